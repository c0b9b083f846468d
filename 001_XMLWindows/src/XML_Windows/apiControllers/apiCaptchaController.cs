/*
 * Handles the captcha round trip. getBitMap first fetches a token, stores it in the static token
 * field and then downloads the image for it; isValid later checks the user's letters against that
 * stored token. getBitMap must therefore run first, and each new call replaces the token for every
 * caller.
 */
using System;
using System.Drawing;

namespace XML_Windows.apiControllers
{
    class apiCaptchaController
    {
        /// <summary>
        /// this is the token associated with the last downloaded image
        /// </summary>
        public static string token;

        public static Bitmap getBitMap()
        {
            apiController.baseUrl = "https://localhost:44376";
            // A failed token request leaves token null, so the image URL then ends in "token=".
            token = apiController.get<string>("/api/captcha/gettoken");

            return apiController.getImage("/captchaimage?token=" + token);
        }


        public static bool isValid(string letters)
        {
            var url = String.Format("/api/captcha/isTokenValid?token={0}&response={1}",token, letters);
            apiController.baseUrl = "https://localhost:44376";
            // A non-success response makes doRequest return default(bool), so a server error reads
            // as false.
            return apiController.get<Boolean>(url);
        }
    }
}
