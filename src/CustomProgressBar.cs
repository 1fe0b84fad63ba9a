using System.Drawing;
using System.Windows.Forms;
using Lorbetra;

public class CustomProgressBar : ProgressBar
{
    public NotificationPopup.ColorScheme ColorScheme { get; set; }

    public CustomProgressBar()
    {
        // UserPaint makes the control call OnPaint instead of drawing the native bar, and double
        // buffering stops flicker when Value changes.
        this.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        // The whole control is painted flat, with no border or inset.
        Rectangle rec = new Rectangle(0, 0, this.Width, this.Height);

        // Paint the background
        using (SolidBrush backgroundBrush = new SolidBrush(ColorScheme.ProgressBackground))
        {
            e.Graphics.FillRectangle(backgroundBrush, rec);
        }

        // Calculate the progress width
        int progressWidth = (int)((float)(Value - Minimum) / (Maximum - Minimum) * Width);

        // Paint the progress
        if (progressWidth > 0)
        {
            // The fill is scaled to Value's place between Minimum and Maximum. For example, Value
            // 25 with Minimum 0 and Maximum 100 on a 200-pixel-wide bar fills 50 pixels. When the
            // width rounds down to 0, only the background shows.
            using (SolidBrush progressBrush = new SolidBrush(ColorScheme.ProgressColor))
            {
                e.Graphics.FillRectangle(progressBrush, 0, 0, progressWidth, Height);
            }
        }
    }
}
