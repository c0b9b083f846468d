// Stand-in for CodeBridge.GoogleStats, an analytics service that is not rebuilt: events are
// accepted and dropped, so the program runs without it.
namespace CodeBridge
{
    public static class GoogleStats
    {
        public static void logEvent(string category, string action, string label)
        {
        }
    }
}
