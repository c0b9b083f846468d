using System;

namespace XML_Windows.apiControllers
{
    class apiReviewController
    {
        /// <summary>
        /// The static baseUrl is shared, so it is set before every call. Returns false when the
        /// server rejects the review, because doRequest then yields null.
        /// </summary>
        public static bool addRating(string captchaToken, string Response, xml.core.Rating.Review Rating)
        {
            apiController.baseUrl = "https://localhost:44376";
            var result = apiController.post<string>("/api/review/", captchaToken, Response, Rating);
            return result != null;
        }

        /// <summary>
        /// This sends the same POST to the same route as addRating, and returns false the same way.
        /// </summary>
        public static bool updateRating(string captchaToken, string Response, xml.core.Rating.Review Rating)
        {
            apiController.baseUrl = "https://localhost:44376";
            var result = apiController.post<string>("/api/review/", captchaToken, Response, Rating);
            return result != null;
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
