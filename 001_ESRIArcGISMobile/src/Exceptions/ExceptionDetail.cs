/*
 * Pairs an integer error code with a message in a mutable value type. Because it is a struct,
 * setting Code or Message on a copy does not change the original.
 */
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Exceptions
{
    internal struct ExceptionDetail
    {
        private int m_code;
        private string m_message;

        public int Code
        {
            get
            {
                return this.m_code;
            }
            set
            {
                this.m_code = value;
            }
        }

        public string Message
        {
            get
            {
                return this.m_message;
            }
            set
            {
                this.m_message = value;
            }
        }

    }
}
