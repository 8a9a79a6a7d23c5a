/*
 * Designer that shows a service Url and its parts (scheme, server, server instance, service) as
 * linked design-time properties. Setting Url parses it into the parts, and setting any part
 * rebuilds Url from all four parts. Url is kept in ShadowProperties, while the parts live in
 * fields on this designer. PreFilterProperties substitutes these designer properties into the
 * component's property grid, and the action list edits Server and Service through them.
 */
using System;
using System.Collections.Generic;
using System.Text;

using System.ComponentModel.Design;
using System.ComponentModel;
using System.Collections;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MobileServiceDesigner : ComponentDesigner
    {
        private string m_scheme;
        private string m_serverName;
        private string m_serviceName;
        private string m_serverInstance = "ArcGIS";

        private DesignerActionListCollection m_actionLists;

        public MobileServiceDesigner()
        {
            ResetProperties();
        }

        public override void Initialize(IComponent component)
        {
            base.Initialize(component);
        }

        /// <summary>
        /// Restores the defaults of scheme http, empty server and service, and instance ArcGIS; the
        /// shadowed Url is not touched.
        /// </summary>
        private void ResetProperties()
        {
            m_scheme = "http";
            m_serverName = "";
            m_serviceName = "";
            m_serverInstance = "ArcGIS";
        }

        private void ParseUrlProperty(string url)
        {
            if (String.IsNullOrEmpty(url))
            {
                ResetProperties();
                return;
            }

            // A string that is not an absolute URI makes this constructor throw, and the exception
            // leaves the Url setter.
            Uri uriUrl = new Uri(url);

            // At least five segments are needed for the root, instance, services/, a service name
            // and the last segment.
            if (uriUrl.Segments.Length < 5)
            {
                ResetProperties();
                return;
            }

            // Server and scheme are written to the fields directly, so they do not trigger a Url
            // rebuild; if a later check fails they are reset again.
            m_serverName = uriUrl.GetComponents(UriComponents.HostAndPort, UriFormat.SafeUnescaped);
            m_scheme = uriUrl.Scheme;


            string suffix = uriUrl.Segments[uriUrl.Segments.Length - 1];

            // The last segment must be MobileServer, compared without case.
            if (string.Compare(suffix.TrimEnd('/'), "mobileserver", true) != 0)
            {
                ResetProperties();
                return;
            }

            // This match is exact and case-sensitive, unlike the MobileServer and MapServer
            // checks.
            int indexServicePart = Array.IndexOf<string>(uriUrl.Segments, "services/");
            if (indexServicePart < 0)
            {
                ResetProperties();
                return;
            }

            // A MapServer segment just before MobileServer is dropped from the service name. A URL
            // without it still parses, but the rebuilt Url always includes MapServer.
            int serviceEnd = uriUrl.Segments.Length - 1;
            if (string.Compare(uriUrl.Segments[serviceEnd - 1].TrimEnd('/'), "MapServer", true) == 0)
            {
                serviceEnd--;
            }

            StringBuilder sb = new StringBuilder();
            for (int i = indexServicePart + 1; i < serviceEnd; i++)
            {
                sb.Append(uriUrl.Segments[i]);
            }
            // Goes through the setter, which trims slashes and rebuilds Url; at this point the
            // instance is still the old value, so Url is final only after the next assignment.
            this.Service = sb.ToString();

            StringBuilder sb1 = new StringBuilder();
            for (int i = 0; i < indexServicePart; i++)
            {
                sb1.Append(uriUrl.Segments[i]);
            }

            // Joins the segments before services/, starting with the root /, for example /ArcGIS/,
            // which the setter trims to ArcGIS.
            this.ServerInstance = sb1.ToString();
        }

        private void SetUrlProperty()
        {
            if (String.IsNullOrEmpty(this.Server) || String.IsNullOrEmpty(this.ServerInstance) || String.IsNullOrEmpty(this.ServerScheme) || String.IsNullOrEmpty(this.Service))
            {
                this.ShadowProperties["Url"] = "";
                return;
            }

            string urlFormat = "{3}://{0}/{1}/services/{2}/MapServer/MobileServer";
            string url = string.Format(urlFormat, this.Server, this.ServerInstance, this.Service, this.ServerScheme);
            this.ShadowProperties["Url"] = url;
        }

        [DesignOnly(true), DefaultValue(""), Category("Service"), Description("The name of the service on the Web Server.")]
        [RefreshProperties(RefreshProperties.All)]
        public string Service
        {
            get { return m_serviceName; }
            set 
            { 
                // Slashes are trimmed at both ends, so folder/svc/ is stored as folder/svc.
                m_serviceName = value;
                if (!string.IsNullOrEmpty(m_serviceName))
                {
                    m_serviceName = m_serviceName.Trim('/');
                }
                SetUrlProperty();
            }
        }

        [DefaultValue("ArcGIS"), Category("Service"), Description("The instance of ArcGIS Server usually 'ArcGIS'.")]
        [RefreshProperties(RefreshProperties.All), DesignOnly(true)]
        public string ServerInstance
        {
            get { return m_serverInstance; }
            set 
            { 
                m_serverInstance = value;
                if (!string.IsNullOrEmpty(m_serverInstance))
                {
                    m_serverInstance = m_serverInstance.Trim('/');
                }
                SetUrlProperty();
            }
        }

        [DesignOnly(true), DefaultValue(""), Category("Service"), Description("The name of the Web Server.")]
        [RefreshProperties(RefreshProperties.All)]
        public string Server
        {
            get { return m_serverName; }
            set 
            { 
                m_serverName = value;
                if (!string.IsNullOrEmpty(m_serverName))
                {
                    m_serverName = m_serverName.Trim('/');
                }
                SetUrlProperty();
            }
        }

        [DefaultValue("http"), Category("Service"), Description("The scheme of the Web Server.")]
        [RefreshProperties(RefreshProperties.All), DesignOnly(true)]
        public string ServerScheme
        {
            get { return m_scheme; }
            set 
            { 
                m_scheme = value;
                SetUrlProperty();
            }
        }

        [DefaultValue(""), Category("Service"), Description("The Mobile Service Url.")]
        [RefreshProperties(RefreshProperties.All)]
        public string Url
        {
            // Reads the shadowed value.
            get { return this.ShadowProperties["Url"] as string; }
            set 
            { 
                // Stored before parsing so the typed text is kept even when parsing resets the
                // parts; a successful parse then overwrites it with the rebuilt Url.
                this.ShadowProperties["Url"] = value;
                ParseUrlProperty(value);
            }
        }
        
        /// <summary>
        /// Points Url at this designer, replacing the component's own Url descriptor. It also adds
        /// the four part properties, which the component itself lacks. Reads and writes of these
        /// properties in the grid therefore reach this designer's properties.
        /// </summary>
        protected override void PreFilterProperties(IDictionary properties)
        {
            base.PreFilterProperties(properties);

            PropertyDescriptor prop = TypeDescriptor.CreateProperty(typeof(MobileServiceDesigner), "Url", typeof(string), null);
            properties["Url"] = prop;

            PropertyDescriptor prop2 = TypeDescriptor.CreateProperty(typeof(MobileServiceDesigner), "Service", typeof(string), null);
            properties.Add("Service", prop2);

            PropertyDescriptor prop3 = TypeDescriptor.CreateProperty(typeof(MobileServiceDesigner), "Server", typeof(string), null);
            properties.Add("Server", prop3);

            PropertyDescriptor prop4 = TypeDescriptor.CreateProperty(typeof(MobileServiceDesigner), "ServerInstance", typeof(string), null);
            properties.Add("ServerInstance", prop4);
            

            PropertyDescriptor prop5 = TypeDescriptor.CreateProperty(typeof(MobileServiceDesigner), "ServerScheme", typeof(string), null);
            properties.Add("ServerScheme", prop5);
        }

        public override DesignerActionListCollection ActionLists
        {
            get
            {
                if (m_actionLists == null)
                {
                    m_actionLists = new DesignerActionListCollection();
                    m_actionLists.Add(new MobileServiceActionList(this));
                }
                return m_actionLists;
            }
        }
    }
}
