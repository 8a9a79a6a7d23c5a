using System;

namespace ESRI.ArcGIS.Mobile.Client.ArcGisOnlineServices
{
    /// <summary>
    /// 
    /// </summary>
    public class JsonExceptionInfo
    {
        /// <summary>
        /// 
        /// </summary>
        public JsonExceptionInfo() {  }

        /// <summary>
        /// 
        /// </summary>
        public JsonException Error { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class JsonException : Exception
    {
        /// <summary>
        /// 
        /// </summary>
        public int Code { set { } }

        /// <summary>
        /// 
        /// </summary>
        public new string Message { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class GenerateTokenResponse
    {
        /// <summary>
        /// 
        /// </summary>
        public GenerateTokenResponse() { }

        /// <summary>
        /// 
        /// </summary>
        public string Token { set { } }

        /// <summary>
        /// 
        /// </summary>
        public long Expires { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class User
    {
        /// <summary>
        /// 
        /// </summary>
        public User() { }

        /// <summary>
        /// 
        /// </summary>
        public string UserName { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string FullName { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Description { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Email { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Organization { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string DefaultGroupId { set { } }

        /// <summary>
        /// 
        /// </summary>        
        public System.Collections.Generic.IList<Group> Groups { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class Group
    {
        /// <summary>
        /// 
        /// </summary>
        public Group() { }

        /// <summary>
        /// 
        /// </summary>
        public string Id { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Title { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Description { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Phone { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Thumbnail { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class SearchResponse
    {
        /// <summary>
        /// 
        /// </summary>
        public SearchResponse() { }

        /// <summary>
        /// 
        /// </summary>
        public int Total { set { } }

        /// <summary>
        /// 
        /// </summary>
        public int Start { set { } }

        /// <summary>
        /// 
        /// </summary>
        public int Num { set { } }

        /// <summary>
        /// 
        /// </summary>
        public int NextStart { set { } }

        /// <summary>
        /// 
        /// </summary>        
        public System.Collections.Generic.IList<ContentItem> Results { set { } }
    }

    /// <summary>
    /// 
    /// </summary>
    public class ContentItem
    {
        /// <summary>
        /// 
        /// </summary>
        public ContentItem() { }
        
		/// <summary>
		/// 
		/// </summary>
		public string Id { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Item { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string ItemType { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Owner { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Guid { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Name { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Title { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Type { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Description { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string Thumbnail { set { } }
    }
}
