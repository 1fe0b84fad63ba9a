/*
 * Draws WinForms menus and dropdowns in the colors of a NotificationPopup.ColorScheme.
 * CustomToolStripRenderer paints item backgrounds, item text and separators itself. It also hands
 * a CustomColorTable built from the same scheme to the base professional renderer, which takes its
 * colors from that table for the parts it still draws. Toolstrip borders are left unpainted.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Lorbetra
{
    public class CustomToolStripRenderer : ToolStripProfessionalRenderer
    {
        private readonly NotificationPopup.ColorScheme colorScheme;

        public CustomToolStripRenderer(NotificationPopup.ColorScheme colorScheme) : base(new CustomColorTable(colorScheme))
        {
            this.colorScheme = colorScheme;
        }

        /// <summary>
        /// The base background drawing is never called, so the selected item gets the hover color
        /// and every other item gets the plain dropdown background, each filled over the content
        /// rectangle.
        /// </summary>
        protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
        {
            if (e.Item.Selected)
            {
                using (var brush = new SolidBrush(colorScheme.DropdownHover))
                {
                    e.Graphics.FillRectangle(brush, e.Item.ContentRectangle);
                }
            }
            else
            {
                using (var brush = new SolidBrush(colorScheme.DropdownBackground))
                {
                    e.Graphics.FillRectangle(brush, e.Item.ContentRectangle);
                }
            }
        }

        protected override void OnRenderItemText(ToolStripItemTextRenderEventArgs e)
        {
            var textRect = e.TextRectangle;
            var itemRect = e.Item.ContentRectangle;
            // Centers the text box vertically in the item. For an item 22 px high with text 16 px
            // high, centerY is Top + 3. Integer division rounds down, so an odd leftover pixel
            // ends up below the text.
            int centerY = itemRect.Top + (itemRect.Height - textRect.Height) / 2;
            
            var centeredRect = new Rectangle(textRect.X, centerY, textRect.Width, textRect.Height);
            
            using (var sf = new StringFormat())
            {
                sf.Alignment = StringAlignment.Near;
                sf.LineAlignment = StringAlignment.Center;
                // Long text is kept on one line inside centeredRect instead of wrapping onto a
                // second line.
                sf.FormatFlags = StringFormatFlags.NoWrap;
                
                using (var textBrush = new SolidBrush(e.Item.Selected ? colorScheme.TextPrimary : colorScheme.TextPrimary))
                {
                    e.Graphics.DrawString(e.Text, e.Item.Font, textBrush, centeredRect, sf);
                }
            }
        }

        /// <summary>
        /// Leaving this empty stops the base renderer from drawing a border around the strip.
        /// </summary>
        protected override void OnRenderToolStripBorder(ToolStripRenderEventArgs e)
        {
        }

        protected override void OnRenderSeparator(ToolStripSeparatorRenderEventArgs e)
        {
            using (var pen = new Pen(colorScheme.DropdownBorder, 1))
            {
                var rect = e.Item.ContentRectangle;
                // Draws a horizontal line at the vertical middle of the separator, inset 8 px from
                // each side.
                e.Graphics.DrawLine(pen, rect.Left + 8, rect.Top + rect.Height / 2, rect.Right - 8, rect.Top + rect.Height / 2);
            }
        }
    }

    /// <summary>
    /// Both ends of the selected and pressed gradients use the same hover color, so those
    /// highlights come out flat.
    /// </summary>
    public class CustomColorTable : ProfessionalColorTable
    {
        private readonly NotificationPopup.ColorScheme colorScheme;

        public CustomColorTable(NotificationPopup.ColorScheme colorScheme)
        {
            this.colorScheme = colorScheme;
        }

        public override Color MenuItemSelected => colorScheme.DropdownHover;
        public override Color MenuItemSelectedGradientBegin => colorScheme.DropdownHover;
        public override Color MenuItemSelectedGradientEnd => colorScheme.DropdownHover;
        public override Color MenuItemPressedGradientBegin => colorScheme.DropdownHover;
        public override Color MenuItemPressedGradientEnd => colorScheme.DropdownHover;
        /// <summary>
        /// A transparent border leaves the selected item highlighted by its fill alone, with no
        /// outline.
        /// </summary>
        public override Color MenuItemBorder => Color.Transparent;
        public override Color MenuBorder => colorScheme.DropdownBorder;
        public override Color ToolStripDropDownBackground => colorScheme.DropdownBackground;
        public override Color ImageMarginGradientBegin => colorScheme.DropdownBackground;
        public override Color ImageMarginGradientMiddle => colorScheme.DropdownBackground;
        public override Color ImageMarginGradientEnd => colorScheme.DropdownBackground;
    }
}
