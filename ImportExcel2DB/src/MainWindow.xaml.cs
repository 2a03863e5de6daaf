/*
 * Imports rows from the first sheet of a spreadsheet into the "structures1" table of an XML data
 * set file, then writes that file back in place. Both paths come from text boxes that the browse
 * buttons can fill. dofile loads both sources and copies the XML to a temp backup. For each sheet
 * row it then sets the shared newRow and sheetRow fields and calls CopyRow, adding the row only
 * when CopyRow returns true. Errors are shown in message boxes, not thrown.
 */
using System;
using System.Data;
using System.IO;
using System.Windows;
using ExcelWrapper;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;

namespace ImportExcel2DB
{
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Shared state between dofile and CopyRow: dofile must assign both fields before each
        /// CopyRow call.
        /// </summary>
        DataRow newRow;
        DataRow sheetRow;
        
        public MainWindow()
        {
            InitializeComponent();
        }
        
        void Window_Loaded(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            this.txtin.Text = "C:\\ProgramData\\SylaVia\\PolesnWires\\pnwdata.xml";
        }
        
        void dofile()
        {
            try
            {
                ExcelFile MyExcel = new ExcelFile(this.txtFile.Text, false);
                DataTable mytable = MyExcel.GetFirstSheet(null);
                DataSet ds = new DataSet();
                // ReadSchema takes column types from the file's inline schema, so CopyRow's
                // assignments are converted to, and checked against, those types.
                ds.ReadXml(this.txtin.Text, System.Data.XmlReadMode.ReadSchema);
                Random random = new Random();
                string newfile = Path.GetFileName(this.txtin.Text);
                // For example, "pnwdata.xml" becomes the temp folder plus "pnwdata.xml_12345.bak",
                // so repeated imports normally get separate backups.
                newfile = Path.GetTempPath() + newfile + "_" + random.Next().ToString() + ".bak";
                // The backup is taken only after both sources were read successfully, and before
                // the file is overwritten.
                System.IO.File.Copy(this.txtin.Text, newfile, true);
                DataTable table = ds.Tables["structures1"];
                short counter = 0;
                foreach (DataRow currentSheetRow in mytable.Rows)
                {
                    sheetRow = currentSheetRow;
                    // NewRow gives a detached row, so a partly filled row from a failed CopyRow
                    // never reaches the table.
                    newRow = table.NewRow();
                    if (CopyRow())
                    {
                        table.Rows.Add(newRow);
                        // Going past 32767 imported rows throws OverflowException, which the catch
                        // below reports. Because WriteXml comes after the loop, no rows are saved.
                        counter = checked((short)(counter + 1));
                    }
                }
                // The schema is written too, so the next import can read the file again with
                // ReadSchema.
                ds.WriteXml(this.txtin.Text, System.Data.XmlWriteMode.WriteSchema);
                Interaction.MsgBox(counter.ToString() + " poles imported", MsgBoxStyle.Information, "Import");
            }
            catch (Exception ex)
            {
                // Any failure here, such as a missing file, ends the import before WriteXml,
                // leaving the XML file unchanged.
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
            }
        }
        
        void Button_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            // This notice is informational only; the import always follows it.
            Interaction.MsgBox("A backup copy of the database file will be made before editing", MsgBoxStyle.Information, "Import Pole Types");
            this.dofile();
        }
        
        void btnBr1_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            var OpenFileDialog1 = new OpenFileDialog();
            if (OpenFileDialog1.ShowDialog() == true)
                this.txtFile.Text = OpenFileDialog1.FileName;
        }
        
        void btnBr2_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            var OpenFileDialog1 = new OpenFileDialog();
            if (OpenFileDialog1.ShowDialog() == true)
                this.txtin.Text = OpenFileDialog1.FileName;
        }
        
        /// <summary>
        /// Copies sheet columns to table columns by position, not in sequence: 15–17 go to the wind
        /// limits, 18 to limitTrans, 19 to limitultimate, 20 to limitultimatetrans, 21 to
        /// limitDownload and 23 to limitdownult. Column 22 is never read. A sheet with fewer than
        /// 28 columns, or a value that the table column can't take, makes it return false.
        /// </summary>
        bool CopyRow()
        {
            try
            {
                this.newRow["code"] = this.sheetRow[0];
                this.newRow["description"] = this.sheetRow[1];
                this.newRow["defLength"] = this.sheetRow[2];
                this.newRow["defSunk1"] = this.sheetRow[3];
                this.newRow["defHeight"] = this.sheetRow[4];
                this.newRow["material"] = this.sheetRow[5];
                this.newRow["weightTotal"] = this.sheetRow[6];
                this.newRow["diamTipLong"] = this.sheetRow[7];
                this.newRow["diamTipTrans"] = this.sheetRow[8];
                this.newRow["diamAvLong"] = this.sheetRow[9];
                this.newRow["diamAvTrans"] = this.sheetRow[10];
                this.newRow["diamGLLong"] = this.sheetRow[11];
                this.newRow["diamGLTrans"] = this.sheetRow[12];
                this.newRow["diamButtLong"] = this.sheetRow[13];
                this.newRow["diamButtTrans"] = this.sheetRow[14];
                this.newRow["limitTrans"] = this.sheetRow[18];
                this.newRow["limitDownload"] = this.sheetRow[21];
                this.newRow["limitnowind"] = this.sheetRow[15];
                this.newRow["limitwind1"] = this.sheetRow[16];
                this.newRow["limitwind2"] = this.sheetRow[17];
                this.newRow["limitultimate"] = this.sheetRow[19];
                this.newRow["limitdownult"] = this.sheetRow[23];
                this.newRow["limitultimatetrans"] = this.sheetRow[20];
                this.newRow["remarks"] = this.sheetRow[24];
                this.newRow["Favourite"] = this.sheetRow[25];
                this.newRow["setName"] = this.sheetRow[26];
                // Converted explicitly with Visual Basic rules, so a numeric cell gives false for
                // 0 and true for any other value.
                this.newRow["geometry"] = Conversions.ToBoolean(this.sheetRow[27]);
                return true;
            }
            catch (Exception ex)
            {
                // The message names the failing row by its column 0 code. The row is skipped, and
                // the import goes on with the next one.
                Interaction.MsgBox(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Code: ", this.sheetRow[0]), "\r\n"), ex.Message), 
                    MsgBoxStyle.Information, "Import");
                return false;
            }
        }
    }
}
