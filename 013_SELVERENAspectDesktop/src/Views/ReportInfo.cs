/*
 * Holds the data used to build a printed map report: page and paper size, map and legend images,
 * title-block text, and the parts schedules and part images. PartSchedule groups one part type's
 * column headers and rows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using ESRI.ArcGIS.Client.Toolkit;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.Desktop.Views
{
    public class ReportInfo
	{
		/// <summary>
		/// Named after paper sizes in inches.
		/// </summary>
		public enum ReportSize
		{
			EightByEleven,
			ElevenBySeventeen
		}

		/// <summary>
		/// Kept separately from PaperSize; nothing in this class keeps the two consistent.
		/// </summary>
		public Size ReportPageSize { get; set; }
		public string MapName { get; set; }
		public string MapAddress { get; set; }
		public string MapLegendHeader { get; set; }
		public Bitmap ReportMap { get; set; }
		public Bitmap ReportLegend { get; set; }
		public Bitmap CompassRose { get; set; }
		public Bitmap ScaleBarImage { get; set; }
		public ScaleLine ScaleBar { get; set; }
		public string CreatedBy { get; set; }
		public string Title { get; set; }
		public string Notes { get; set; }
		public string Client { get; set; }
		public string Revision { get; set; }
		public string ApprovedBy { get; set; }
		public string Disclaimer { get; set; }
		public IList<PartSchedule> PartSchedules { get; set; }
		/// <summary>
		/// Each entry pairs a string with an image attribute of a part.
		/// </summary>
		public IList<Tuple<string, ImageAttribute>> PartsImageList { get; set; }
		public IList<string> PartsTypeList { get; set; }
		/// <summary>
		/// No rule here ties these entries to PartsTypeList by position.
		/// </summary>
		public IList<int> PartCount { get; set; }
		public ArrayList LegendData { get; set; }
		public DataTable PartListHeader { get; set; }
		public DataTable PartListSummary { get; set; }
		public ReportSize PaperSize { get; set; }
		public bool IncludePartImages { get; set; }
		public int ImagesPerPage { get; set; }
		public Uri CompanyLogoSource { get; set; }
		public bool IncludePartsList { get; set; }
    }

	public class PartSchedule
	{
		/// <summary>
		/// The arguments are stored as given, without null checks or copies, and cannot be
		/// reassigned from outside the class.
		/// </summary>
		public PartSchedule(string partTypeName, string[] headers, IList<string[]> partInfo)
		{
			PartTypeName = partTypeName;
			Headers = headers;
			PartInfo = partInfo;
		}

		public string PartTypeName { get; private set; }
		public string[] Headers { get; private set; }
		/// <summary>
		/// Each array is one part's row, normally read against Headers for the column names.
		/// </summary>
		public IList<string[]> PartInfo { get; private set; }
	}
}
