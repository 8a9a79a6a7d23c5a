/*
 * Declares an abstract Condition with a write-only ClauseConnector, a virtual DisplayString and
 * virtual XML read and write methods, along with the classes that derive from it.
 * DataColumnCondition is the abstract base for the numeric range, numeric, string, date and
 * generic-equals conditions, while UserDefinedCondition derives from Condition directly. Each
 * class overrides ReadXml and WriteXml. Each concrete class except UserDefinedCondition also
 * overrides DisplayString, and every DisplayString shown returns an empty string.
 */
using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{
	public abstract class Condition
	{
		/// <summary>
		/// A public constructor on an abstract class runs only as part of constructing a subclass.
		/// </summary>
		public Condition()
		{
		}

		public ClauseConnector Connector
		{
			set
			{
			}
		}

		/// <summary>
		/// Virtual with a base body, so a subclass that does not override it inherits the empty
		/// string.
		/// </summary>
		public virtual string DisplayString
		{
			get
			{
				return "";
			}
		}

		public virtual void ReadXml(XmlReader xmlReader)
		{
		}

		public virtual void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	/// <summary>
	/// Abstract, so it is never created on its own; it overrides only the XML methods and inherits
	/// DisplayString from Condition.
	/// </summary>
	public abstract class DataColumnCondition : Condition
	{
		public DataColumnCondition()
		{
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	/// <summary>
	/// Overrides all three virtual members, as do the numeric, string, date and generic-equals
	/// conditions below.
	/// </summary>
	public class NumericRangeCondition : DataColumnCondition
	{
		public NumericRangeCondition()
		{
		}

		public override string DisplayString
		{
			get
			{
				return "";
			}
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	public class NumericCondition : DataColumnCondition
	{
		public NumericCondition()
		{
		}

		public override string DisplayString
		{
			get
			{
				return "";
			}
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	public class StringCondition : DataColumnCondition
	{
		public StringCondition()
		{
		}

		public override string DisplayString
		{
			get
			{
				return "";
			}
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	public class DateCondition : DataColumnCondition
	{
		public DateCondition()
		{
		}

		public override string DisplayString
		{
			get
			{
				return "";
			}
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	/// <summary>
	/// Inherits DisplayString from Condition unchanged, so it shows the base value, an empty string
	/// here.
	/// </summary>
	public class UserDefinedCondition : Condition
	{
		public UserDefinedCondition()
		{
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}

	public class GenericEqualsCondition : DataColumnCondition
	{
		public GenericEqualsCondition()
		{
		}

		public override string DisplayString
		{
			get
			{
				return "";
			}
		}

		public override void ReadXml(XmlReader xmlReader)
		{
		}

		public override void WriteXml(XmlWriter xmlWriter)
		{
		}
	}
}
