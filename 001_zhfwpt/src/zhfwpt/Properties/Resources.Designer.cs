using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

namespace zhfwpt.Properties
{
	[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
	[DebuggerNonUserCode]
	internal class Resources
	{
		private static ResourceManager resourceMan;

		private static CultureInfo resourceCulture;

		internal Resources()
		{
		}

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static ResourceManager Manager
		{
			get
			{
				if (object.ReferenceEquals(resourceMan, null))
				{
					resourceMan = new ResourceManager("zhfwpt.Properties.Resources", typeof(Resources).Assembly);
				}
				return resourceMan;
			}
		}

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static CultureInfo Culture
		{
			get
			{
				return resourceCulture;
			}
			set
			{
				resourceCulture = value;
			}
		}

		internal static System.Drawing.Bitmap LoadBitmap1()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7304), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadStandBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7314), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadStandHoverBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7328), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadBitmap4()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7342), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadBitmap5()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7356), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadCodeBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7370), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadCodeHoverBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7384), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadSearchBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7398), resourceCulture);
		}

		internal static System.Drawing.Bitmap LoadSearchHoverBitmap()
		{
			return (System.Drawing.Bitmap)Manager.GetObject(Resources2.LocalStrings.GetString(7412), resourceCulture);
		}
	}
}
