using System;

namespace XML_Windows.apiControllers
{
    class apiReviewController
    {
        /// <summary>
        /// The static baseUrl is shared, so it is set before every call. The result is discarded,
        /// so failures are not reported.
        /// </summary>
        public static void addRating(string captchaToken, string Response, xml.core.Rating.Review Rating)
        {
            apiController.baseUrl = "https://localhost:44376";
            var result = apiController.post<string>("/api/review/", captchaToken, Response, Rating);
        }

        /// <summary>
        /// This sends the same POST to the same route as addRating.
        /// </summary>
        public static void updateRating(string captchaToken, string Response, xml.core.Rating.Review Rating)
        {
            apiController.baseUrl = "https://localhost:44376";
            var result = apiController.post<string>("/api/review/", captchaToken, Response, Rating);
        }

        /// <summary>
        /// Returns false both for "no review" and for any non-success response, because doRequest
        /// then yields default(bool).
        /// </summary>
        public static bool hasReview(Guid guid, int contentId)
        {
            string url = String.Format("/api/review/hasReview?guid={0}&contentId={1}",guid, contentId);
            apiController.baseUrl = "https://localhost:44376";
            return apiController.get<bool>(url);
        }
    }
}
