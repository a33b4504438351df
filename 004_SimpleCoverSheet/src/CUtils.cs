/*
 * Static helpers for a Windows Forms app: exporting tabular data to Excel through late-bound COM
 * calls, wrapping user32 calls for window-update locking and key polling, converting lengths
 * between GDI units, measuring text and scanning attribute collections. ExcelIt turns its input
 * into a DataTable and copies it into a 2-D array with the column captions as the first row. It
 * then writes that array in one assignment to the first sheet of the first open workbook. Unit
 * conversion passes through a units-per-inch table, where Pixel and every other unlisted unit take
 * the supplied dpi.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.ComponentModel;
using System.Reflection;

namespace SimpleCoverSheet
{
	public class CUtils
	{
		[DllImport("user32", EntryPoint = "LockWindowUpdate")]
		private static extern void LockWindowUpdateNative(IntPtr hWnd);
		// Mono's user32 has no LockWindowUpdate; the form then just repaints as it changes.
		public static void LockWindowUpdate(IntPtr hWnd)
		{
			// Only these two exceptions are swallowed, so the call becomes a no-op; any other
			// failure still propagates.
			try { LockWindowUpdateNative(hWnd); } catch (EntryPointNotFoundException) { } catch (DllNotFoundException) { }
		}
		[DllImport("user32.dll")]
		private static extern int GetAsyncKeyState(int key);

		public static void ExcelIt(object objForExport)
		{
			object[,] objHoldData = null;
			int intRowCount = 0;
			int intColumnCount = 0;
			object objWorkbook = null;
			DataTable dt = null;

			if (objForExport is DataTable)
				dt = (DataTable) objForExport;
			else if (objForExport is DataView)
				dt = ((DataView) objForExport).ToTable();
			else if (objForExport is DataRow[])
			{
				DataRow[] dr = (DataRow[]) objForExport;
				// An empty array returns before Excel starts, since the schema can only be reached
				// through a row's Table.
				if (dr.Length > 0)
				{
					// Clone copies the columns but no rows; ImportRow then adds each selected
					// row's values.
					dt = dr[0].Table.Clone();
					for (int i = 0; i < dr.Length; i++)
						dt.ImportRow(dr[i]);
				}
				else
					return;
			}
			else
			{
				MessageBox.Show("Don't work with this.");
				return;
			}

			// One extra row holds the captions: 3 data rows and 2 columns give a 4×2 array, with
			// data in rows 1 to 3.
			intRowCount = dt.Rows.Count + 1;
			intColumnCount = dt.Columns.Count;
			objHoldData = new object[intRowCount ,  intColumnCount];
			for(int i = 0; i < dt.Columns.Count; i++)
				objHoldData[0, i] = dt.Columns[i].Caption;
			for(int i = 0; i < dt.Rows.Count; i++)
			{
				for(int j = 0; j < dt.Columns.Count; j++)
					objHoldData[i + 1, j] = dt.Rows[i][j];			
			}

			//start excel
			object objEXL = GetExcelObject();
			object objBooks = objEXL.GetType().InvokeMember("Workbooks",
				BindingFlags.GetProperty,
				null, objEXL, null);
			objEXL.GetType().InvokeMember("Visible",
				BindingFlags.SetProperty,
				null, objEXL, new Object[] { true });    
			// With no workbook open a new one is added; otherwise the first workbook is reused,
			// because COM collection indices start at 1.
			if((int) objBooks.GetType().InvokeMember("Count",
				BindingFlags.GetProperty, null, objBooks, null) == 0)
			{
				objWorkbook = objBooks.GetType().InvokeMember("Add",
					BindingFlags.InvokeMethod, null, objBooks, null,
					System.Globalization.CultureInfo.GetCultureInfo("en-US"));

			}
			else
			{
				objWorkbook = objBooks.GetType().InvokeMember("Item",
					BindingFlags.GetProperty, null, objBooks,
					new Object[]{1});

			}
			object objSheets = objWorkbook.GetType().InvokeMember("Worksheets",
				BindingFlags.GetProperty, null, objWorkbook, null);
			object[] Parameters = new Object[1];
			Parameters[0] = 1;
			object objSheet = objSheets.GetType().InvokeMember("Item",
				BindingFlags.GetProperty, null, objSheets, Parameters);
			object objRange = objSheet.GetType().InvokeMember("Range",
				BindingFlags.GetProperty, null, objSheet, new Object[] { "A1" });
    
			// Resizing from A1 to the array's size (4×2 gives A1:B4) limits ClearContents and the
			// Value write to exactly that block.
			object objRange1 = objRange.GetType().InvokeMember("Resize",
				BindingFlags.GetProperty, null, objRange, new Object[] { intRowCount, intColumnCount});
    
			objRange1.GetType().InvokeMember("ClearContents",
				BindingFlags.InvokeMethod, null, objRange1, null, 
				System.Globalization.CultureInfo.GetCultureInfo("en-US"));
			objRange1.GetType().InvokeMember("Value",
				BindingFlags.SetProperty, null, objRange1, new Object[]{ objHoldData } , 
				System.Globalization.CultureInfo.GetCultureInfo("en-US"));		
		}

		public static bool DoesKeyIsPressed(Keys key)
		{
			// Any nonzero state counts as pressed, so a press recorded since the previous query
			// also returns true.
			return (GetAsyncKeyState((int)key) != 0);
		}

		/// <summary>A length in one unit given in another; dpi is the pixel density for Pixel and Display.</summary>
		public static float Convert(System.Drawing.GraphicsUnit from, System.Drawing.GraphicsUnit to, float value, float dpi)
		{
			// Converts through inches. For example, Point to Pixel at 96 dpi turns 72 into 72 × 96
			// / 72 = 96.
			return from == to ? value : value * UnitsPerInch(to, dpi) / UnitsPerInch(from, dpi);
		}

		private static float UnitsPerInch(System.Drawing.GraphicsUnit unit, float dpi)
		{
			switch (unit)
			{
				case System.Drawing.GraphicsUnit.Inch: return 1f;
				case System.Drawing.GraphicsUnit.Point: return 72f;
				case System.Drawing.GraphicsUnit.Document: return 300f;
				case System.Drawing.GraphicsUnit.Millimeter: return 25.4f;
				// Pixel, Display, World and any other unlisted unit all use the caller's dpi.
				default: return dpi;
			}
		}

		/// <summary>A rectangle in the given unit as whole pixels.</summary>
		public static System.Drawing.Rectangle GetPixelRectangle(System.Drawing.RectangleF rect, System.Drawing.GraphicsUnit unit, float dpiX, float dpiY)
		{
			// X and Width use dpiX, while Y and Height use dpiY. Each value is rounded on its own
			// after conversion.
			return System.Drawing.Rectangle.Round(new System.Drawing.RectangleF(
				Convert(unit, System.Drawing.GraphicsUnit.Pixel, rect.X, dpiX), Convert(unit, System.Drawing.GraphicsUnit.Pixel, rect.Y, dpiY),
				Convert(unit, System.Drawing.GraphicsUnit.Pixel, rect.Width, dpiX), Convert(unit, System.Drawing.GraphicsUnit.Pixel, rect.Height, dpiY)));
		}

		/// <summary>The size of text in pixels: with TextRenderer (GDI) when useTextRenderer is set, else with GDI+.</summary>
		public static System.Drawing.Size MeasureString(string text, System.Drawing.Font font, bool useTextRenderer)
		{
			if (useTextRenderer)
				return TextRenderer.MeasureText(text, font);
			// GDI+ measuring needs a Graphics, and a 1×1 bitmap supplies one. Ceiling rounds the
			// fractional size up to whole pixels.
			using (System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(1, 1))
			using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bmp))
				return System.Drawing.Size.Ceiling(g.MeasureString(text, font));
		}

		#region Type Attribute Functions
		/// <summary>
		///  Does the specified Attribute Collection containt the specified type.
		/// </summary>
		/// <param name="collection">Attribute Collection to check.</param>
		/// <param name="attributeType">Type to Search for.</param>
		public static bool AttributeCollectionContainsType(AttributeCollection collection, Type attributeType)
		{
			foreach (Attribute attribute in collection)
			{
				// This is an exact type match, so subclasses of attributeType do not count.
				if (attribute.GetType() == attributeType) 
					return true;
			}
			return false;
		}

		#endregion Type Attribute Functions

		private static object GetExcelObject() 
		{
			object excelObject = null;
			string excelApplicationProgID = "Excel.Application";
			// First try to get an already open running copy of excel.
			try 
			{
				// GetActiveObject throws when no Excel is running, and the catch-all then creates
				// a new instance from the ProgID.
				excelObject = Marshal.GetActiveObject(excelApplicationProgID);
			}
			catch 
			{
				// Otherwise create an instance of Excel.
				excelObject = Activator.CreateInstance(Type.GetTypeFromProgID(excelApplicationProgID));
			}
			return excelObject;
		}
	}
}
