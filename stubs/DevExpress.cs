// Stand-in for the DevExpress WinForms controls that Form1 uses (XtraForm, SimpleButton, SvgImage), which no
// registry here serves: only the members Form1 calls. Drawing the SVG is a renderer's work and is not done.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
        public AppearanceObject Appearance { get; } = new AppearanceObject();

        protected override void OnLoad(EventArgs e)
        {
            if (Appearance.Options.UseBackColor)
            {
                BackColor = Appearance.BackColor;
            }
            base.OnLoad(e);
        }
    }

    public class AppearanceObject
    {
        public Color BackColor { get; set; }
        public AppearanceOptions Options { get; } = new AppearanceOptions();
    }

    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }
    }

    public class SimpleButton : Button
    {
        private readonly System.Windows.Forms.ToolTip suggerimento = new System.Windows.Forms.ToolTip();

        public ButtonImageOptions ImageOptions { get; } = new ButtonImageOptions();

        /// <summary>Text shown when the pointer rests on the button.</summary>
        public string ToolTip
        {
            get { return suggerimento.GetToolTip(this); }
            set { suggerimento.SetToolTip(this, value); }
        }
    }

    public class ButtonImageOptions
    {
        public DevExpress.Utils.Svg.SvgImage SvgImage { get; set; }
    }
}

namespace DevExpress.Utils.Svg
{
    /// <summary>An SVG document, made from a resource stream; it is held, not drawn.</summary>
    public class SvgImage
    {
        public SvgImage(Stream stream)
        {
            Documento = new StreamReader(stream).ReadToEnd();
        }

        public string Documento { get; }
    }
}
