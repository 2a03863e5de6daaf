using System;
using System.Data;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using ExcelWrapper;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using Microsoft.Win32;

namespace ImportExcel2DB
{
    [DesignerGenerated]
    public partial class MainWindow : Window, IComponentConnector
    {
        DataRow dr;
        DataRow dr2;
        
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
                DataTable mytable = new DataTable();
                mytable = MyExcel.GetFirstSheet(null);
                DataSet ds = new DataSet();
                ds.ReadXml(this.txtin.Text, System.Data.XmlReadMode.ReadSchema);
                Random random = new Random();
                string newfile = Path.GetFileName(this.txtin.Text);
                newfile = Path.GetTempPath() + newfile + "_" + random.Next().ToString() + ".bak";
                System.IO.File.Copy(this.txtin.Text, newfile, true);
                DataTable table = ds.Tables["structures1"];
                short counter = 0;
                foreach (DataRow currentDr2 in mytable.Rows)
                {
                    dr2 = currentDr2;
                    dr = table.NewRow();
                    if (Copyy())
                    {
                        table.Rows.Add(dr);
                        counter = checked((short)(counter + 1));
                    }
                }
                ds.WriteXml(this.txtin.Text, System.Data.XmlWriteMode.WriteSchema);
                Interaction.MsgBox(counter.ToString() + " poles imported", MsgBoxStyle.Information, "Import");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                Interaction.MsgBox(exception.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
        }
        
        void Button_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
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
        
        bool Copyy()
        {
            bool Result;
            try
            {
                this.dr["code"] = RuntimeHelpers.GetObjectValue(this.dr2[0]);
                this.dr["description"] = RuntimeHelpers.GetObjectValue(this.dr2[1]);
                this.dr["defLength"] = RuntimeHelpers.GetObjectValue(this.dr2[2]);
                this.dr["defSunk1"] = RuntimeHelpers.GetObjectValue(this.dr2[3]);
                this.dr["defHeight"] = RuntimeHelpers.GetObjectValue(this.dr2[4]);
                this.dr["material"] = RuntimeHelpers.GetObjectValue(this.dr2[5]);
                this.dr["weightTotal"] = RuntimeHelpers.GetObjectValue(this.dr2[6]);
                this.dr["diamTipLong"] = RuntimeHelpers.GetObjectValue(this.dr2[7]);
                this.dr["diamTipTrans"] = RuntimeHelpers.GetObjectValue(this.dr2[8]);
                this.dr["diamAvLong"] = RuntimeHelpers.GetObjectValue(this.dr2[9]);
                this.dr["diamAvTrans"] = RuntimeHelpers.GetObjectValue(this.dr2[10]);
                this.dr["diamGLLong"] = RuntimeHelpers.GetObjectValue(this.dr2[11]);
                this.dr["diamGLTrans"] = RuntimeHelpers.GetObjectValue(this.dr2[12]);
                this.dr["diamButtLong"] = RuntimeHelpers.GetObjectValue(this.dr2[13]);
                this.dr["diamButtTrans"] = RuntimeHelpers.GetObjectValue(this.dr2[14]);
                this.dr["limitTrans"] = RuntimeHelpers.GetObjectValue(this.dr2[18]);
                this.dr["limitDownload"] = RuntimeHelpers.GetObjectValue(this.dr2[21]);
                this.dr["limitnowind"] = RuntimeHelpers.GetObjectValue(this.dr2[15]);
                this.dr["limitwind1"] = RuntimeHelpers.GetObjectValue(this.dr2[16]);
                this.dr["limitwind2"] = RuntimeHelpers.GetObjectValue(this.dr2[17]);
                this.dr["limitultimate"] = RuntimeHelpers.GetObjectValue(this.dr2[19]);
                this.dr["limitdownult"] = RuntimeHelpers.GetObjectValue(this.dr2[23]);
                this.dr["limitultimatetrans"] = RuntimeHelpers.GetObjectValue(this.dr2[20]);
                this.dr["remarks"] = RuntimeHelpers.GetObjectValue(this.dr2[24]);
                this.dr["Favourite"] = RuntimeHelpers.GetObjectValue(this.dr2[25]);
                this.dr["setName"] = RuntimeHelpers.GetObjectValue(this.dr2[26]);
                this.dr["geometry"] = Conversions.ToBoolean(this.dr2[27]);
                Result = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                Interaction.MsgBox(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Code: ", this.dr2[0]), "\r\n"), exception.Message), 
                    MsgBoxStyle.Information, "Import");
                Result = false;
                ProjectData.ClearProjectError();
            }
            return Result;
        }
    }
}
