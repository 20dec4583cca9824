/*
 * Wraps a TrackBar with a caption label and a number label as one control. Minimum, Maximum and
 * Value pass straight through to the slider, so the TrackBar's own range rules apply. The slider's
 * ValueChanged refreshes the number label and is passed on, while its MouseUp and KeyUp are both
 * turned into ValueSet.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace RawReader
{
    /// <summary>
    /// A setting's caption (ValueName) with its number, over a slider. ValueChanged is raised on
    /// every change, ValueSet when the user lets go of the slider (mouse up or key up).
    /// </summary>
    public class ValuePanel : UserControl
    {
        private Label nameLabel = new Label();
        private Label valueLabel = new Label();
        private TrackBar slider = new TrackBar();

        public event EventHandler ValueChanged;
        public event EventHandler ValueSet;

        public ValuePanel()
        {
            Size = new Size(213, 55);
            nameLabel.Location = new Point(10, 4);
            nameLabel.AutoSize = true;
            valueLabel.Location = new Point(150, 4);
            valueLabel.Size = new Size(55, 13);
            valueLabel.TextAlign = ContentAlignment.TopRight;
            valueLabel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            slider.Location = new Point(4, 20);
            slider.Size = new Size(205, 30);
            slider.AutoSize = false;
            slider.TickStyle = TickStyle.None;
            slider.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            // The slider raises this for values set from code too, so assigning Value raises
            // ValueChanged but never ValueSet.
            slider.ValueChanged += delegate
            {
                valueLabel.Text = slider.Value.ToString();
                if (ValueChanged != null) ValueChanged(this, EventArgs.Empty);
            };
            // Raised on every release, even when the value did not change; a key release fires it
            // the same way.
            slider.MouseUp += delegate { OnValueSet(); };
            slider.KeyUp += delegate { OnValueSet(); };
            Controls.Add(nameLabel);
            Controls.Add(valueLabel);
            Controls.Add(slider);
            // Sets the first text by hand, because ValueChanged has not fired yet and the label
            // would stay empty.
            valueLabel.Text = slider.Value.ToString();
        }

        private void OnValueSet()
        {
            if (ValueSet != null) ValueSet(this, EventArgs.Empty);
        }

        public int Minimum
        {
            get { return slider.Minimum; }
            set { slider.Minimum = value; }
        }

        public int Maximum
        {
            get { return slider.Maximum; }
            set { slider.Maximum = value; }
        }

        public int Value
        {
            get { return slider.Value; }
            set { slider.Value = value; }
        }

        public string ValueName
        {
            get { return nameLabel.Text; }
            set { nameLabel.Text = value; }
        }
    }
}
