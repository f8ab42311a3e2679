/*
 * Resolves the base addresses for one endpoint environment. The constructor stores the environment
 * type, fills three addresses from a fixed table, and then lets application settings replace the
 * share API and panel addresses. The thumbnail address cannot be replaced from settings. All of
 * this happens once, at construction. The public setters still let callers change the addresses
 * afterwards.
 */
using Autodesk.Connectivity.WebServicesTools;
using System;
using System.Configuration;

namespace Autodesk.Connectivity.VaultConnect
{
    public class EndPointInfo
    {
        public Uri ForgeSimpleShareURI { get; set; }
        public Uri SharedViewsURI { get; set; }
        public Uri BaseThumbnailURI { get; set; }
        public EndPointType EndPointType { get; private set; }

        /// <summary>
        /// Parameterless construction selects Staging. ShareViewProxy instead passes the type it
        /// reads from EndpointConfiguration.
        /// </summary>
        public EndPointInfo()
            :this(EndPointType.Staging)
        {
        }
        public EndPointInfo(EndPointType endPointType)
        {
            EndPointType = endPointType;
            // Must run after EndPointType is assigned, because the switch reads it.
            InitializeEnvironmentInfo();

        }

        private void InitializeEnvironmentInfo()
        {
            switch (EndPointType)
            {
                case EndPointType.Development:
                    ForgeSimpleShareURI = new Uri("https://developer-dev.api.autodesk.com");
                    SharedViewsURI = new Uri("https://sharedviewspanel-dev.autodesk.com"); 
                    BaseThumbnailURI = new Uri("https://viewer-api-dev.cdn.autodesk.com/viewer/v1/viewables/");
                    break;
                case EndPointType.Staging:
                    ForgeSimpleShareURI = new Uri("https://developer-stg.api.autodesk.com");
                    SharedViewsURI = new Uri("https://sharedviewspanel-staging.autodesk.com"); 
                    BaseThumbnailURI = new Uri("https://viewer-api-staging.cdn.autodesk.com/viewer/v1/viewables/");
                    break;
                case EndPointType.Production:
                    ForgeSimpleShareURI = new Uri("https://developer.api.autodesk.com");
                    SharedViewsURI = new Uri("https://sharedviewspanel.autodesk.com");
                    BaseThumbnailURI = new Uri("https://viewer-api.cdn.autodesk.com/viewer/v1/viewables/");
                    break;
                default:
                    // Any type outside the three listed ones makes construction fail. A new
                    // environment therefore needs its own case here.
                    throw new ArgumentOutOfRangeException(nameof(EndPointType));
            }

            //Override if config is specified.
            var forgeURI = ConfigurationManager.AppSettings["ForgeSimpleShareURI"];
            // A missing or empty setting keeps the table value. A non-empty value that is not a
            // valid absolute address makes the Uri constructor throw, so construction fails.
            if (!string.IsNullOrEmpty(forgeURI))
            {
                ForgeSimpleShareURI = new Uri(forgeURI);
            }

            var sharedViewsURI = ConfigurationManager.AppSettings["SharedViewsURI"];
            if (!string.IsNullOrEmpty(sharedViewsURI))
            {
                SharedViewsURI = new Uri(sharedViewsURI);
            }
        }
    }
}
