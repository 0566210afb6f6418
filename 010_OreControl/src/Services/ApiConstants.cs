/*
 * Endpoint addresses for the tracking service. The profile and token URLs are rebuilt from
 * ServiceUrl on every read, so assigning ServiceUrl redirects them, while PositionsEndpoint is
 * fixed text. GetSearchEndpoint returns a relative path: workId 7 and "trips" give
 * /api/v1/work/7/search/trips.
 */
namespace OreControl.Services
{
    public static class ApiConstants
    {
        public static String ServiceUrl = "https://tracking.example";
        public static String ProfileEndpoint => ServiceUrl+"/api/auth/profile";
        public static String TokenEndpoint => ServiceUrl + "/api/auth/token";
        public static String PositionsEndpoint => "wss://tracking.example/ws/";

        public static String GetSearchEndpoint(String searchName, int workId)
                                 => $"/api/v1/work/{workId}/search/{searchName}";

    }
}
