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
				ResourceManager val = resourceMan;
				if (object.ReferenceEquals(val, null))
				{
					ResourceManager val2 = new ResourceManager("zhfwpt.Properties.Resources", typeof(Resources).Assembly);
					resourceMan = val2;
					val = val2;
				}
				return val;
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
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7304), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap2()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7314), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap3()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7328), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap4()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7342), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap5()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7356), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadCodeBitmap()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7370), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap7()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7384), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap8()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7398), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}

		internal static System.Drawing.Bitmap LoadBitmap9()
		{
			object @object = Manager.GetObject(Resources2.LocalStrings.GetString(7412), resourceCulture);
			return (System.Drawing.Bitmap)@object;
		}
	}
}
