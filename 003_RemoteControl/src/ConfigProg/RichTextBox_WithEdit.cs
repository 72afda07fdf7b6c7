/*
 * Lets a RichTextBox's RTF content be edited at design time. The zRichText property exposes Rtf,
 * and its modal editor round-trips the value through a temporary file opened in WordPad.
 */
using System;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.ComponentModel;
using System.Drawing.Design;

using System.IO;
using System.Diagnostics;

namespace ConfigProg
{
    public class RtbWithEdit : RichTextBox
    {
        [Editor(typeof(RtfEditor), typeof(UITypeEditor))]
        public String zRichText
        {
            get { return base.Rtf; }
            set { base.Rtf = value; }
        }
    }

    class RtfEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }
        public override object EditValue(ITypeDescriptorContext context,
                                         IServiceProvider provider, object value)
        {
            // The file has a fixed name in the temp folder. The editor blocks until WordPad exits,
            // then returns whatever text was saved and deletes the file.
            String tmp = Path.Combine(Path.GetTempPath(), "text.rtf");
            File.WriteAllText(tmp, Convert.ToString(value));
            Process.Start("wordpad.exe", "\"" + tmp + "\"").WaitForExit();
            value = File.ReadAllText(tmp);
            File.Delete(tmp);
            return value;
        }
    }
}
