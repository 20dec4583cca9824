/*
 * Builds the About window in code: a bold title from the assembly's product name and version, a
 * read-only scrolling box with the credits text resource, and one OK button.
 */
using System.Drawing;
using System.Windows.Forms;
using PaletteConverter.Properties;

namespace PaletteConverter
{
    /// <summary>
    /// The program's name and version, the credits, and OK.
    /// </summary>
    public class AboutBox : Form
    {
        public AboutBox()
        {
            Label title = new Label();
            // ProductName and ProductVersion come from the entry assembly's attributes.
            title.Text = Application.ProductName + " " + Application.ProductVersion;
            title.Font = new Font(this.Font, FontStyle.Bold);
            title.Location = new Point(12, 12);
            title.Size = new Size(360, 20);
            TextBox credits = new TextBox();
            credits.Multiline = true;
            credits.ReadOnly = true;
            credits.ScrollBars = ScrollBars.Vertical;
            credits.Text = Resources.credits;
            credits.Location = new Point(12, 40);
            credits.Size = new Size(360, 150);
            Button ok = new Button();
            ok.Text = "OK";
            ok.DialogResult = DialogResult.OK;
            ok.Location = new Point(297, 200);
            this.Controls.AddRange(new Control[] { title, credits, ok });
            this.AcceptButton = ok;
            // OK serves as both accept and cancel button, so Enter and Escape both close the
            // window with DialogResult.OK.
            this.CancelButton = ok;
            this.Text = "About " + Application.ProductName;
            this.ClientSize = new Size(384, 235);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            // CenterParent takes effect when the window is shown with an owner.
            this.StartPosition = FormStartPosition.CenterParent;
        }
    }
}
