/*
 * Shows a borderless, topmost popup near the top-right of the primary screen that announces a
 * detected meeting. It counts down six seconds on a thin bar at its bottom, then slides away and
 * closes. The constructor builds the controls and picks a color scheme from
 * Settings.Default.Theme. It then starts a 10 ms countdown timer and a 50 ms mouse-polling timer,
 * and OnLoad slides the window in from 300 px to the right. While the cursor is over the popup or
 * its dropdown, the countdown pauses and a round close button shows. Every action first calls
 * InitiateClose, whose isClosing flag makes the timers and handlers stop; it then asks the first
 * open Form1 to act through CheckWebViewLoded with a PopupOptions value.
 */
using Lorbetra.Data.Remote;
using Lorbetra.Properties;
using Lorbetra.Utils;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;

namespace Lorbetra
{
    /// <summary>
    /// A self-closing notification window. Its timers, its dropdown and the static settings and
    /// system events it subscribes to all live only as long as the form, and OnFormClosing releases
    /// them.
    /// </summary>
    public class NotificationPopup : Form
    {
        /// <summary>
        /// Drives the countdown: each tick takes its Interval off remainingTime while the cursor is
        /// away.
        /// </summary>
        private Timer progressTimer;
        /// <summary>
        /// Polls the cursor position, because MouseEnter/MouseLeave on the form and its child
        /// controls are not relied on.
        /// </summary>
        private Timer mouseCheckTimer;

        /// <summary>
        /// Added to PopupBg by SetupProgressBar. It stays null until then, so ApplyColorScheme
        /// checks it before use.
        /// </summary>
        private CustomProgressBar timerProgressBar;
        /// <summary>
        /// Milliseconds the popup stays up without hover. It is also the progress bar's Maximum, so
        /// the bar's Value can be set straight from remainingTime.
        /// </summary>
        private const int DISPLAY_DURATION = 6000;
        /// <summary>
        /// Milliseconds left, kept in the range 0..DISPLAY_DURATION by the clamp in
        /// ProgressTimer_Tick.
        /// </summary>
        private int remainingTime;
        /// <summary>
        /// True while the cursor is over the inflated form rectangle or the open dropdown.
        /// CheckMousePosition and the dropdown's MouseEnter handler set it.
        /// </summary>
        private bool isMouseOver;
        /// <summary>
        /// Set once by InitiateClose and never cleared. Every timer tick and timer-state update
        /// returns early once it is true, so a hover during the slide-out cannot restart the
        /// countdown.
        /// </summary>
        private bool isClosing;
        /// <summary>
        /// Tracks whether the dropdown was opened by the button, so a second click on the button
        /// closes it instead of reopening it.
        /// </summary>
        private bool isDropdownOpen;

        // Scaling factors for high-DPI displays
        private float scaleFactor;

        // Improved rounded corners support
        private int CornerRadius;
        private int ShadowOffset;

        // Theme support
        public struct ColorScheme
        {
            /// <summary>
            /// GradientStart and GradientEnd are the left and right ends of the horizontal gradient
            /// that PopupBg_Paint fills the card with.
            /// </summary>
            public Color GradientStart;
            public Color GradientEnd;
            public Color ShadowColor;
            public Color FormBackground;
            public Color PanelBackground;
            public Color AppIcon;
            public Color TextPrimary;
            public Color TextSecondary;
            public Color ButtonBackground;
            public Color ButtonText;
            public Color ButtonHover;
            public Color DropdownBackground;
            public Color DropdownHover;
            public Color DropdownBorder;
            /// <summary>
            /// The three CloseBtn colors feed the close button's back color, its hover color and
            /// the 1 px ring drawn in BtnClose_Paint.
            /// </summary>
            public Color CloseBtnBackground;
            public Color CloseBtnHoverBackground;
            public Color CloseBtnBorder;
            /// <summary>
            /// Handed to the progress bar through its ColorScheme property, along with the rest of
            /// the scheme.
            /// </summary>
            public Color ProgressBackground;
            public Color ProgressColor;
        }

        /// <summary>
        /// ColorScheme is a struct, so this holds a copy of the chosen scheme. Later edits to
        /// darkColorScheme or lightColorScheme show only after DetectAndApplyTheme assigns it
        /// again.
        /// </summary>
        public ColorScheme currentColorScheme;

        private System.Drawing.Image originalAppIconImage;

        // Kept so OnFormClosing can unsubscribe it from the static settings object.
        private PropertyChangedEventHandler settingsChangedHandler;
        private IContainer components;
        private Label lblMicDetected;
        private Label lblAppName;
        private Button btnDropDownMenu;
        private Button btnInstantMeeting;
        private ContextMenuStrip dropdownMenu;
        private ToolStripMenuItem menuStartWithTemplate;
        private ToolStripMenuItem menuNotificationSettings;
        private ToolStripMenuItem showAllMeetings;
        private Button btnClose;
        private Panel mainPanel;
        private PictureBox appIcon;
        private Panel PopupBg;

        /// <summary>
        /// Replaced by the constructor argument. Each entry becomes one dropdown item, and an empty
        /// list leaves only the two fixed items.
        /// </summary>
        private List<UpcomingMeeting> upcomingMeetings = new List<UpcomingMeeting>();
        /// <summary>
        /// Used as the arc's bounding-box size, not as a true radius, so on the 32 px tall buttons
        /// the corners curve with an 8 px radius. It is not scaled by DPI.
        /// </summary>
        private int BtnRadius = 16;

        // Define color schemes for both modes
        public ColorScheme darkColorScheme = new ColorScheme
        {
            GradientStart = Color.FromArgb(35, 66, 99),
            GradientEnd = Color.FromArgb(40, 30, 67),
            ShadowColor = Color.FromArgb(15, 0, 0, 0),
            FormBackground = Color.FromArgb(33, 30, 41),
            AppIcon = Color.FromArgb(254, 254, 254),
            PanelBackground = Color.FromArgb(45, 45, 48),
            TextPrimary = Color.FromArgb(254, 254, 254),
            TextSecondary = Color.FromArgb(156, 163, 175),
            ButtonBackground = Color.FromArgb(137, 208, 241),
            ButtonText = Color.Black,
            ButtonHover = Color.FromArgb(111, 199, 237),
            DropdownBackground = Color.FromArgb(45, 45, 48),
            DropdownHover = Color.FromArgb(62, 62, 66),
            DropdownBorder = Color.FromArgb(79, 79, 79),
            CloseBtnBackground = Color.FromArgb(35, 66, 99),
            CloseBtnHoverBackground = Color.FromArgb(46, 86, 128),
            CloseBtnBorder = Color.FromArgb(61, 94, 129),
            ProgressBackground = Color.FromArgb(78, 92, 99),
            ProgressColor = Color.FromArgb(137, 208, 241),
        };

        /// <summary>
        /// Chosen only when Settings.Default.Theme equals "light" exactly, case included. Any other
        /// value, including null, gets the dark scheme.
        /// </summary>
        public ColorScheme lightColorScheme = new ColorScheme
        {
            GradientStart = Color.FromArgb(223, 209, 251),
            GradientEnd = Color.FromArgb(255, 233, 233),
            ShadowColor = Color.FromArgb(20, 0, 0, 0),
            FormBackground = Color.FromArgb(250, 250, 250),
            AppIcon = Color.FromArgb(124, 98, 196),
            PanelBackground = Color.FromArgb(255, 255, 255),
            TextPrimary = Color.FromArgb(2, 6, 23),
            TextSecondary = Color.FromArgb(75, 85, 99),
            ButtonBackground = Color.FromArgb(124, 98, 196),
            ButtonText = Color.FromArgb(248, 250, 252),
            ButtonHover = Color.FromArgb(96, 72, 150),
            DropdownBackground = Color.FromArgb(255, 255, 255),
            DropdownHover = Color.FromArgb(243, 244, 246),
            DropdownBorder = Color.FromArgb(209, 213, 219),
            CloseBtnBackground = Color.FromArgb(223, 209, 251),
            CloseBtnHoverBackground = Color.FromArgb(214, 194, 255),
            CloseBtnBorder = Color.FromArgb(172, 157, 203),
            ProgressBackground = Color.FromArgb(212, 196, 255),
            ProgressColor = Color.FromArgb(124, 98, 196),
        };

        /// <summary>
        /// The setup order matters. The controls must exist before any theme is applied.
        /// SetupRoundedCorners sets CornerRadius before SetupProgressBar reads it; with the
        /// opposite order the bar would get square corners. PositionPopup sets the resting location
        /// that OnLoad later slides into.
        /// </summary>
        public NotificationPopup(string appName, List<UpcomingMeeting> upcomingMeetings)
        {
            // Get the DPI scaling factor of the system
            scaleFactor = this.DeviceDpi / 96f;
            // ShowUpcomingMeetings iterates this list, so it must not be null.
            this.upcomingMeetings = upcomingMeetings;
            // Creates every control that the theme and setup methods below touch.
            InitializeComponent();

            // Detect and apply theme before other setup
            DetectAndApplyTheme();

            // Among other things, SetupPopup calls ApplyColorScheme a second time, while
            // timerProgressBar is still null.
            SetupPopup(appName);
            // The countdown starts here, before the form is shown, so the popup's sliding in
            // already uses up part of the six seconds.
            SetupTimer();
            PositionPopup();
            SetupRoundedCorners();
            SetupProgressBar();
            SetupMouseCheckTimer();

            // SystemEvents is static and keeps this form reachable through the handler until
            // OnFormClosing removes it.
            SystemEvents.UserPreferenceChanged += SystemEvents_UserPreferenceChanged;

            // Subscribe to setting changes
            settingsChangedHandler = (sender, e) =>
            {
                // Only a change to the Theme setting re-themes the popup; every other setting
                // change is ignored.
                if (e.PropertyName == "Theme")
                {
                    // Asks the form to repaint so the gradient is redrawn with the newly chosen
                    // scheme.
                    Invalidate();
                    DetectAndApplyTheme();
                }
            };
            // Held in settingsChangedHandler so the same delegate instance can be removed again.
            Settings.Default.PropertyChanged += settingsChangedHandler;
        }

        // Set up mouse position checking
        private void SetupMouseCheckTimer()
        {
            // At 50 ms the hover state is rechecked about five times per countdown tick at the
            // nominal rates.
            mouseCheckTimer = new Timer();
            mouseCheckTimer.Interval = 50; // Check more frequently than the progress timer
            mouseCheckTimer.Tick += MouseCheckTimer_Tick;
            mouseCheckTimer.Start();
        }

        // Handle mouse position checking
        private void MouseCheckTimer_Tick(object sender, EventArgs e)
        {
            // Stops polling as soon as closing has begun, even before the timer itself is stopped.
            if (isClosing) return;
            CheckMousePosition();
        }

        /// <summary>
        /// Picks the scheme by the Theme setting and repaints the controls with it.
        /// </summary>
        private void DetectAndApplyTheme()
        {
            // If reading the setting or applying the scheme throws, the dark scheme is applied
            // instead.
            try
            {
                currentColorScheme = Settings.Default.Theme =="light" ? lightColorScheme : darkColorScheme;
                ApplyColorScheme();
            }
            catch (Exception)
            {
                currentColorScheme = darkColorScheme;
                ApplyColorScheme();
            }
        }

        /// <summary>
        /// Pushes currentColorScheme onto every themed control and can be called again on each
        /// theme change. The icon, arrow and close images are chosen by the Theme setting directly,
        /// not by the scheme.
        /// </summary>
        public void ApplyColorScheme()
        {
            // Apply colors to main panels
            PopupBg.Paint -= PopupBg_Paint;
            // InitializeComponent already attaches PopupBg_Paint. Removing it first and then
            // adding it keeps exactly one subscription, however many times this method runs.
            PopupBg.Paint += PopupBg_Paint;
            ApplyButtonTheme(btnDropDownMenu);
            ApplyButtonTheme(btnInstantMeeting);

            // Update icon
            appIcon.Image = Settings.Default.Theme == "light" ? Properties.Resources.ic_lorbetra_notification_purple : Properties.Resources.ic_lorbetra_notification_white;

            btnDropDownMenu.Image = Settings.Default.Theme == "light" ? Properties.Resources.ic_keyboard_arrow_down : Properties.Resources.ic_keyboard_arrow_down_dark;
            // Makes a new 12x12 bitmap on every theme change so the close glyph fits inside the 32
            // px round button; the one it replaces is disposed.
            var oldCloseImage = btnClose.Image;
            btnClose.Image = Settings.Default.Theme == "light" ? new Bitmap(Properties.Resources.ic_close_black, 12, 12) : new Bitmap(Properties.Resources.ic_close_white, 12, 12);
            oldCloseImage?.Dispose();
            // Flat buttons take their hover color from FlatAppearance, so it must change along
            // with BackColor.
            btnClose.FlatAppearance.MouseOverBackColor = currentColorScheme.CloseBtnHoverBackground;
            btnClose.FlatAppearance.BorderSize = 0;
            btnClose.BackColor = currentColorScheme.CloseBtnBackground;

            // Update text colors
            lblAppName.ForeColor = currentColorScheme.TextPrimary;
            lblMicDetected.ForeColor = currentColorScheme.TextPrimary;

            // Update progress bar
            if (timerProgressBar != null)
            {
                // Hands the whole scheme to the bar, which draws with its progress colors, and
                // then forces a repaint.
                timerProgressBar.ColorScheme = currentColorScheme;
                timerProgressBar.Invalidate();
            }
            UpdateDropdownColors();
        }

        /// <summary>
        /// Gives the two action buttons the same flat look. TabStop is turned off so no focus
        /// rectangle is drawn on them.
        /// </summary>
        private void ApplyButtonTheme(Button button)
        {
            button.TabStop = false;
            // Pressed and hovered states share one color, so the button does not flash a third
            // shade when clicked.
            button.FlatAppearance.MouseDownBackColor = currentColorScheme.ButtonHover;
            button.FlatAppearance.MouseOverBackColor = currentColorScheme.ButtonHover;
            button.BackColor = currentColorScheme.ButtonBackground;
            button.ForeColor = currentColorScheme.ButtonText;
        }

        /// <summary>
        /// Re-themes on General or VisualStyle preference changes. The scheme is still taken from
        /// Settings.Default.Theme, not from the Windows setting.
        /// </summary>
        private void SystemEvents_UserPreferenceChanged(object sender, UserPreferenceChangedEventArgs e)
        {
            // Listen for color mode changes
            if (e.Category == UserPreferenceCategory.General || e.Category == UserPreferenceCategory.VisualStyle)
            {
                // Ensure we're on the UI thread
                if (this.InvokeRequired)
                {
                    // SystemEvents may raise this off the UI thread. BeginInvoke posts the same
                    // call to the form's thread, where InvokeRequired is false and the body runs.
                    this.BeginInvoke(new Action(() => SystemEvents_UserPreferenceChanged(sender, e)));
                    return;
                }

                // Any exception from re-theming is swallowed, so a preference change cannot bring
                // down the popup.
                try
                {
                    // Reapply the theme based on current system settings
                    DetectAndApplyTheme();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Re-themes the dropdown and its items after a theme switch; any exception is swallowed.
        /// </summary>
        private void UpdateDropdownColors()
        {
            try
            {
                // Update context menu colors
                if (dropdownMenu != null)
                {
                    dropdownMenu.BackColor = currentColorScheme.DropdownBackground;
                    dropdownMenu.ForeColor = currentColorScheme.TextPrimary;
                    // A new renderer is made because it is given the scheme when it is created.
                    dropdownMenu.Renderer = new CustomToolStripRenderer(currentColorScheme);

                    // Update menu items
                    foreach (ToolStripMenuItem item in dropdownMenu.Items)
                    {
                        item.BackColor = currentColorScheme.DropdownBackground;
                        item.ForeColor = currentColorScheme.TextPrimary;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Scales the corner size to the display and clips the card to it. At 144 DPI, scaleFactor
        /// is 1.5, so CornerRadius becomes (int)39.0 = 39.
        /// </summary>
        private void SetupRoundedCorners()
        {
            // Apply scaled corner radius
            CornerRadius = (int)(26f * scaleFactor);
            ShadowOffset = (int)(2f * scaleFactor);

            // Create rounded region for main panel
            foreach (Control c in this.Controls)
            {
                // Only the first Panel on the form is searched (mainPanel in InitializeComponent),
                // and the loop stops after it whether or not PopupBg was found.
                if (c is Panel panel)
                {
                    // Find the rounded panel inside main panel
                    foreach (Control innerControl in panel.Controls)
                    {
                        if (innerControl.Name == "PopupBg")
                        {
                            // Clips PopupBg to a rounded shape. The Magenta transparency key on
                            // the form then lets the desktop show through outside the corners.
                            innerControl.Region = CreateRoundedRegion(CornerRadius, innerControl.Width, innerControl.Height);
                            break;
                        }
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Builds a rounded-rectangle region. Radius is passed to AddArc as the arc's width and
        /// height, so a value of 26 gives corners with a 13 px radius. A width or height of 0 falls
        /// back to the form's own size.
        /// </summary>
        private Region CreateRoundedRegion(int radius, int width = 0, int height = 0)
        {
            GraphicsPath path = new GraphicsPath();
            int actualWidth = width > 0 ? width : this.Width;
            int actualHeight = height > 0 ? height : this.Height;

            // Create rounded rectangle
            Rectangle r = new Rectangle(0, 0, actualWidth, actualHeight);

            // Top-left corner
            path.AddArc(r.Left, r.Top, radius, radius, 180, 90);

            // Top-right corner
            path.AddArc(r.Right - radius, r.Top, radius, radius, 270, 90);

            // Bottom-right corner
            path.AddArc(r.Right - radius, r.Bottom - radius, radius, radius, 0, 90);

            // Bottom-left corner
            path.AddArc(r.Left, r.Bottom - radius, radius, radius, 90, 90);

            // GraphicsPath joins consecutive arcs with straight lines, so the four arcs plus
            // CloseFigure make the full outline.
            path.CloseFigure();

            return new Region(path);
        }

        /// <summary>
        /// Places a 4 px bar along the bottom of PopupBg. Its Maximum and starting Value both equal
        /// DISPLAY_DURATION, so ProgressTimer_Tick can copy remainingTime into it.
        /// </summary>
        private void SetupProgressBar()
        {
            // Create and configure progress bar with custom drawing
            timerProgressBar = new CustomProgressBar
            {
                Style = ProgressBarStyle.Continuous,
                Height = (int)(4),
                Maximum = DISPLAY_DURATION,
                Value = DISPLAY_DURATION,
                MarqueeAnimationSpeed = 0,  // Disable default animation
                ColorScheme = currentColorScheme // Apply the current theme
            };

            // Find the PopupBg panel
            foreach (Control c in this.Controls)
            {
                if (c is Panel panel)
                {
                    foreach (Control innerControl in panel.Controls)
                    {
                        if (innerControl.Name == "PopupBg")
                        {
                            // With the designer's 395x76 PopupBg, the bar is 395 px wide and sits
                            // at y = 76 - 4 = 72.
                            timerProgressBar.Width = innerControl.Width;
                            timerProgressBar.Location = new Point(0, innerControl.Height - timerProgressBar.Height);
                            timerProgressBar.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;

                            // Added inside PopupBg so that the card's rounded region also clips
                            // the bar.
                            innerControl.Controls.Add(timerProgressBar);
                            // BringToFront keeps the bar above the card's other children.
                            timerProgressBar.BringToFront();
                            // Rounds only the bar's bottom corners so they follow the card's lower
                            // curve.
                            CreateRoundedProgressBar(timerProgressBar, CornerRadius, innerControl.Width, timerProgressBar.Height);

                            break;
                        }
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Clips the bar to a shape with a flat top and rounded bottom corners. The corner box is
        /// capped at the bar's height, so at 96 DPI min(26, 4) = 4 and each corner curves with a 2
        /// px radius.
        /// </summary>
        private void CreateRoundedProgressBar(ProgressBar progressBar, int radius, int width, int height)
        {
            // Using GraphicsPath for precise control over the rounded corners
            GraphicsPath path = new GraphicsPath();

            // Use the exact radius value, as passed from SetupProgressBar
            int cornerRadius = Math.Min(radius, height);

            // When cornerRadius equals height, the right and left edge lines have zero length and
            // the arcs alone form the sides.
            path.AddLine(0, 0, width, 0); // Top edge
            path.AddLine(width, 0, width, height - cornerRadius); // Right edge

            // Only round bottom corners
            if (cornerRadius > 0)
            {
                path.AddArc(width - cornerRadius, height - cornerRadius, cornerRadius, cornerRadius, 0, 90);
                path.AddLine(width - cornerRadius, height, cornerRadius, height); // Bottom edge
                path.AddArc(0, height - cornerRadius, cornerRadius, cornerRadius, 90, 90);
            }

            // With cornerRadius 0, the arc block is skipped. The path then runs from (width,
            // height) straight to (0, height), giving a plain rectangle.
            path.AddLine(0, height - cornerRadius, 0, 0); // Left edge
            path.CloseFigure();

            // Apply the region
            progressBar.Region = new Region(path);
        }

        /// <summary>
        /// 6000 ms in 10 ms steps is 600 ticks. The count is by ticks rather than elapsed time, so
        /// the real duration stretches if ticks arrive late.
        /// </summary>
        private void SetupTimer()
        {
            remainingTime = DISPLAY_DURATION;
            progressTimer = new Timer
            {
                Interval = 10
            };
            progressTimer.Tick += ProgressTimer_Tick;
            progressTimer.Start();
        }

        /// <summary>
        /// Sets the window style, theme, click routing and menu content. The steps here rely on
        /// ShowUpcomingMeetings having filled the menu before SetupDropdownMenuStyle styles its
        /// items.
        /// </summary>
        private void SetupPopup(string appName)
        {
            lblAppName.Text = appName;
            this.TopMost = true;
            this.ShowInTaskbar = false;
            this.FormBorderStyle = FormBorderStyle.None;
            this.StartPosition = FormStartPosition.Manual;
            // Pixels painted in the TransparencyKey color are not shown. The form's square
            // background therefore disappears around the rounded card.
            this.BackColor = Color.Magenta; // This will be treated as transparent
            this.TransparencyKey = Color.Magenta;

            ApplyColorScheme();

            // btnClose also keeps the empty btnClose_Click_1 handler from InitializeComponent;
            // this handler does the closing.
            btnClose.Click += BtnClose_Click;
            btnInstantMeeting.Click += BtnInstantMeeting_Click;
            btnDropDownMenu.Click += BtnDropdownMenu_Click;
            // The notification-settings item gets its handler here, but only the items that
            // ShowUpcomingMeetings adds are placed in the menu.
            menuStartWithTemplate.Click += MenuStartWithTemplate_Click;
            menuNotificationSettings.Click += MenuNotificationSettings_Click;
            showAllMeetings.Click += ShowAllMeetings_Click;

            // Clicking the card body, either label or the icon acts like "Show all meetings".
            PopupBg.Click += ShowAllMeetings_Click;
            lblAppName.Click += ShowAllMeetings_Click;
            lblMicDetected.Click += ShowAllMeetings_Click;
            appIcon.Click += ShowAllMeetings_Click;

            // The close button appears only while the cursor is over the popup; UpdateTimerState
            // controls this.
            btnClose.Visible = false;

            // These Paint handlers reset each button's Region on every repaint, so the shape
            // follows any change in size.
            btnInstantMeeting.Paint += BtnInstantMeeting_Paint;
            btnDropDownMenu.Paint += BtnDropdownMenu_Paint;
            btnClose.Paint += BtnClose_Paint;

            ShowUpcomingMeetings();
            SetupDropdownMenuStyle();


            // A menu closed by a click elsewhere is no longer open. A click on the dropdown button
            // closes it too, and leaves the flag for BtnDropdownMenu_Click to clear.
            dropdownMenu.Closed += (s, args) =>
            {
                // When the menu closes with the cursor over the dropdown button, the flag is left
                // true. The button's Click then comes in, sees the flag, and only clears it, so
                // the menu does not reopen straight away.
                isDropdownOpen = isDropdownOpen && btnDropDownMenu.RectangleToScreen(btnDropDownMenu.ClientRectangle).Contains(Cursor.Position);
            };

            // A click on the form's own surface closes an open menu.
            this.Click += (s, args) =>
            {
                if (dropdownMenu.Visible)
                {
                    dropdownMenu.Close();
                }
            };

            // The menu is its own window outside the form's rectangle. Hovering it counts as
            // hovering the popup, so the countdown pauses.
            dropdownMenu.MouseEnter += (s, args) =>
            {
                isMouseOver = true;
                UpdateTimerState();
            };

            dropdownMenu.MouseLeave += (s, args) =>
            {
                // Leaving the menu is not enough by itself to resume the countdown: the cursor may
                // have moved back onto the form, and CheckMousePosition decides.
                CheckMousePosition();
            };

            // The menu's size is known at Opening, so its rounded clip is rebuilt each time it
            // opens. 16 * scaleFactor is the arc box size.
            dropdownMenu.Opening += (s, args) =>
            {
                // Update the region when the menu opens
                dropdownMenu.Region = CreateRoundedRegion((int)(16f * scaleFactor),dropdownMenu.Width,dropdownMenu.Height);
            };

            // The circular clip is set once, from the designer's 32x32 size.
            SetupCircularCloseButton();
            HideCloseButton();

            // Add mouse events to the main form and main controls
            this.MouseEnter += NotificationPopup_MouseEnter;
            this.MouseLeave += NotificationPopup_MouseLeave;
            // Also attaches the same handlers to every child control, recursively. Both handlers
            // are empty; hover is tracked by polling.
            AddMouseEventsToControl(this);
        }


        /// <summary>
        /// Clips the close button to a circle whose diameter is its shorter side: 32 px with the
        /// designer size.
        /// </summary>
        private void SetupCircularCloseButton()
        {
            int size = Math.Min(btnClose.Width, btnClose.Height);
            GraphicsPath path = new GraphicsPath();
            path.AddEllipse(0, 0, size, size);
            btnClose.Region = new Region(path);
        }

        /// <summary>
        /// Rounds only the left corners, with a fixed 16 px arc box, and leaves the right side
        /// square.
        /// </summary>
        private void BtnStartMeeting_Paint(object sender, PaintEventArgs e)
        {
            // Create only rounded corners for left side
            if (sender is Button button)
            {
                Rectangle rect = new Rectangle(0, 0, button.Width, button.Height);
                using (GraphicsPath path = new GraphicsPath())
                {
                    int radius = 16;

                    // Top-left corner (rounded)
                    path.AddArc(rect.Left, rect.Top, radius, radius, 180, 90);

                    // Top-right corner (square)
                    path.AddLine(rect.Left + radius, rect.Top, rect.Right, rect.Top);

                    // Bottom-right corner (square)
                    path.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom);
                    // Runs the bottom edge back from the bottom-right corner to where the
                    // lower-left arc begins.
                    path.AddLine(rect.Right, rect.Bottom, rect.Left + radius, rect.Bottom);

                    // Bottom-left corner (rounded)
                    path.AddArc(rect.Left, rect.Bottom - radius, radius, radius, 90, 90);

                    path.CloseFigure();
                    button.Region = new Region(path);
                }
            }
        }

        /// <summary>
        /// Passes the flags to CreateButtonRegion to round only the right-hand corners.
        /// </summary>
        private void BtnDropdown_Paint(object sender, PaintEventArgs e)
        {
            CreateButtonRegion(sender as Button, false, true);
        }

        /// <summary>
        /// The dropdown button takes the right half of a split pill shape, rounded on the right
        /// only.
        /// </summary>
        private void BtnDropdownMenu_Paint(object sender, PaintEventArgs e)
        {
            CreateButtonRegion(sender as Button, false, true);
        }

        /// <summary>
        /// The instant-meeting button takes the left half. In the designer layout it spans x
        /// 246..329 and the dropdown starts at 330, so the two read as one rounded pill.
        /// </summary>
        private void BtnInstantMeeting_Paint(object sender, PaintEventArgs e)
        {
            CreateButtonRegion(sender as Button, true, false);
        }

        /// <summary>
        /// Traces the outline clockwise from the top-left, using an arc or a square corner at each
        /// corner according to the flags. A null button, as from a failed "as Button" cast, is
        /// ignored.
        /// </summary>
        private void CreateButtonRegion(Button button, bool roundLeft, bool roundRight)
        {
            if (button == null) return;

            Rectangle rect = new Rectangle(0, 0, button.Width, button.Height);
            using (GraphicsPath path = new GraphicsPath())
            {
                // Top-left corner
                if (roundLeft)
                {
                    path.AddArc(rect.Left, rect.Top, BtnRadius, BtnRadius, 180, 90);
                    // The top edge stops BtnRadius short of the right end only when that corner is
                    // rounded too.
                    path.AddLine(rect.Left + BtnRadius, rect.Top, rect.Right - (roundRight ? BtnRadius : 0), rect.Top);
                }
                else
                {
                    path.AddLine(rect.Left, rect.Top, rect.Right - (roundRight ? BtnRadius : 0), rect.Top);
                }

                // Top-right corner
                if (roundRight)
                {
                    path.AddArc(rect.Right - BtnRadius, rect.Top, BtnRadius, BtnRadius, 270, 90);
                    // On a 32 px tall button with BtnRadius 16, this side line runs from y 16 to y
                    // 16, so the two right arcs meet directly.
                    path.AddLine(rect.Right, rect.Top + BtnRadius, rect.Right, rect.Bottom - BtnRadius);
                }
                else
                {
                    path.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom);
                }

                // Bottom-right corner
                if (roundRight)
                {
                    path.AddArc(rect.Right - BtnRadius, rect.Bottom - BtnRadius, BtnRadius, BtnRadius, 0, 90);
                    path.AddLine(rect.Right - BtnRadius, rect.Bottom, rect.Left + (roundLeft ? BtnRadius : 0), rect.Bottom);
                }
                else
                {
                    path.AddLine(rect.Right, rect.Bottom, rect.Left + (roundLeft ? BtnRadius : 0), rect.Bottom);
                }

                // Bottom-left corner
                if (roundLeft)
                {
                    path.AddArc(rect.Left, rect.Bottom - BtnRadius, BtnRadius, BtnRadius, 90, 90);
                    path.AddLine(rect.Left, rect.Bottom - BtnRadius, rect.Left, rect.Top + BtnRadius);
                }
                else
                {
                    path.AddLine(rect.Left, rect.Bottom, rect.Left, rect.Top);
                }

                path.CloseFigure();
                // The region is set inside Paint, so the button is re-clipped every time it
                // paints.
                button.Region = new Region(path);
            }
        }

        /// <summary>
        /// Draws a 1 px ring around the round close button. The ellipse box is size - 1, so the
        /// right and bottom edges of the ring stay inside the 32 px clip.
        /// </summary>
        private void BtnClose_Paint(object sender, PaintEventArgs e)
        {
            if (sender is not Button button) return;

            int size = Math.Min(button.Width, button.Height);
            Rectangle rect = new Rectangle(0, 0, size - 1, size - 1);
            using (Pen borderPen = new Pen(currentColorScheme.CloseBtnBorder, 1))
            {
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                e.Graphics.DrawEllipse(borderPen, rect);
            }
        }

        /// <summary>
        /// Sets the menu's font, padding and colors once. Hiding the image and check margins lets
        /// the text start at the item's own 12 px left padding.
        /// </summary>
        private void SetupDropdownMenuStyle()
        {
            dropdownMenu.ShowImageMargin = false;
            dropdownMenu.ShowCheckMargin = false;
            dropdownMenu.Font = new Font("Segoe UI", 9f);
            dropdownMenu.ForeColor = currentColorScheme.TextPrimary;
            dropdownMenu.BackColor = currentColorScheme.DropdownBackground;

            // Apply custom renderer
            dropdownMenu.Renderer = new CustomToolStripRenderer(currentColorScheme);

            // Style menu items
            foreach (ToolStripMenuItem item in dropdownMenu.Items)
            {
                item.BackColor = currentColorScheme.DropdownBackground;
                item.ForeColor = currentColorScheme.TextPrimary;
                item.Font = new Font("Segoe UI", 9f);
                // 12 px left and right and 8 px top and bottom give each item a taller click
                // target.
                item.Padding = new Padding(12, 8, 12, 8);
            }
        }

        /// <summary>
        /// isDropdownOpen is cleared by this toggle, and by the menu's Closed handler when the menu
        /// closes some other way, so the next click opens it again.
        /// </summary>
        private void BtnDropdownMenu_Click(object sender, EventArgs e)
        {
            if (isDropdownOpen)
            {
                dropdownMenu.Close();
                isDropdownOpen = false;
                return;
            }

            // A sender that is not a Button leaves the menu closed and the flag false.
            if (sender is Button btn)
            {
                // The point is the button's bottom-left corner in screen coordinates.
                Point location = btn.PointToScreen(new Point(0, btn.Height));
                // Moves the menu left so its right edge lines up with the button's right edge. For
                // example, a button at screen x 1000 that is 39 px wide, with a 265 px menu, gives
                // x = 1000 - 265 + 39 = 774.
                location.X = location.X - dropdownMenu.Width + btn.Width;

                isDropdownOpen = true;
                dropdownMenu.Show(location);
            }
        }

        /// <summary>
        /// Adds one menu item per meeting, then the template and show-all items at the end, so
        /// meetings are listed first in the given order.
        /// </summary>
        private void ShowUpcomingMeetings()
        {
            foreach (UpcomingMeeting meeting in upcomingMeetings)
            {
                var item = new System.Windows.Forms.ToolStripMenuItem();
                // Long titles are passed through EllipsizeString with 43 before being shown.
                item.Text = StringFormatter.Instance.EllipsizeString(meeting.Title, 43);
                // The lambda captures this iteration's meeting. Each item therefore opens its own
                // meeting, passing the id as a string along with the full, unshortened title.
                item.Click += (sender, e) => OpenUpcomingMeeting_Click(sender, e, meeting.MeetingId.ToString(), meeting.Title);
                dropdownMenu.Items.Add(item);
            }
            dropdownMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.menuStartWithTemplate, this.showAllMeetings });
        }

        /// <summary>
        /// Starts the popup closing first, then asks the first open Form1 for an instant meeting.
        /// With no Form1 open, the popup still closes and nothing else happens.
        /// </summary>
        private async void BtnInstantMeeting_Click(object sender, EventArgs e)
        {
            InitiateClose();
            var form = Application.OpenForms.OfType<Form1>().FirstOrDefault();
            if (form != null)
            {
                await form.CheckWebViewLoded(PopupOptions.INSTANT_MEETING);
            }
        }

        /// <summary>
        /// Same flow as the instant-meeting button, with the template option.
        /// </summary>
        private async void MenuStartWithTemplate_Click(object sender, EventArgs e)
        {
            InitiateClose();
            var form = Application.OpenForms.OfType<Form1>().FirstOrDefault();
            if (form != null)
            {
                await form.CheckWebViewLoded(PopupOptions.TEMPLATE_MEETING);
            }
        }

        /// <summary>
        /// Same close-then-delegate flow, with the notification-settings option.
        /// </summary>
        private async void MenuNotificationSettings_Click(object sender, EventArgs e)
        {
            InitiateClose();
            var form = Application.OpenForms.OfType<Form1>().FirstOrDefault();
            if (form != null)
            {
                await form.CheckWebViewLoded(PopupOptions.NOTIFICATION_SETTINGS);
            }
        }

        /// <summary>
        /// Shared by the menu item and by clicks on the card body, labels and icon.
        /// </summary>
        private async void ShowAllMeetings_Click(object sender, EventArgs e)
        {
            InitiateClose();
            var form = Application.OpenForms.OfType<Form1>().FirstOrDefault();
            if (form != null)
            {
                await form.CheckWebViewLoded(PopupOptions.SHOW_ALL_MEETINGS);
            }
        }

        /// <summary>
        /// Also requires a non-empty meeting id before anything is handed to Form1. The popup
        /// closes either way.
        /// </summary>
        private async void OpenUpcomingMeeting_Click(object sender, EventArgs e, string meetingId, string meetingTitle)
        {
            InitiateClose();

            // Get the Form instance
            var form = Application.OpenForms.OfType<Form1>().FirstOrDefault();
            if (form != null && !string.IsNullOrEmpty(meetingId))
            {
                await form.CheckWebViewLoded(PopupOptions.UPCOMING_MEETING, meetingId, meetingTitle);
            }
        }

        /// <summary>
        /// Walks the whole control tree once, at setup. Controls added later, such as the progress
        /// bar, do not get these handlers.
        /// </summary>
        private void AddMouseEventsToControl(Control control)
        {
            control.MouseEnter += NotificationPopup_MouseEnter;
            control.MouseLeave += NotificationPopup_MouseLeave;

            foreach (Control child in control.Controls)
            {
                AddMouseEventsToControl(child);
            }
        }

        /// <summary>
        /// Recomputes the hover state from the cursor's screen position and changes the timers only
        /// when that state flips.
        /// </summary>
        private void CheckMousePosition()
        {
            if (isClosing) return;
            Rectangle formRect = RectangleToScreen(ClientRectangle);
            // Grows the rectangle by 5 px on every side. A 420x101 client area becomes a 430x111
            // hit area.
            formRect.Inflate(5, 5); // Increased padding for better detection during fast movements

            bool wasOver = isMouseOver;

            // Check if the mouse is over the form or its children
            isMouseOver = formRect.Contains(Control.MousePosition);

            // Additional check for dropdown menu if open
            if (!isMouseOver && dropdownMenu.Visible)
            {
                // The menu is a separate top-level window, so its Bounds are already in screen
                // coordinates.
                Rectangle menuRect = dropdownMenu.Bounds;
                isMouseOver = menuRect.Contains(Control.MousePosition);
            }

            // State changed, update timer accordingly
            if (wasOver != isMouseOver)
            {
                // Acting only on a change keeps the 50 ms poll from stopping, starting or
                // re-showing things on every tick.
                UpdateTimerState();
            }
        }

        /// <summary>
        /// Mouse over: pause the countdown and show the close button. Mouse away: resume if time
        /// remains, or begin closing if it has run out, and hide the button.
        /// </summary>
        private void UpdateTimerState()
        {
            if (isClosing) return;

            if (isMouseOver)
            {
                if (progressTimer.Enabled)
                {
                    progressTimer.Stop();
                }
                ShowCloseButton();
            }
            else
            {
                if (remainingTime > 0 && !progressTimer.Enabled)
                {
                    progressTimer.Start();
                }
                else if (remainingTime <= 0)
                {
                    // Covers the case where time reached zero while hovered, so the popup still
                    // closes once the cursor leaves.
                    InitiateClose();
                }
                HideCloseButton();
            }
        }

        private void NotificationPopup_MouseEnter(object sender, EventArgs e)
        {
            // This is now just a backup - the main detection is handled by mouseCheckTimer
        }

        private void NotificationPopup_MouseLeave(object sender, EventArgs e)
        {
            // This is now just a backup - the main detection is handled by mouseCheckTimer
        }

        /// <summary>
        /// Counts down only while the cursor is away, refreshes the bar and starts closing when
        /// time runs out.
        /// </summary>
        private void ProgressTimer_Tick(object sender, EventArgs e)
        {
            if (isClosing) return;

            // Only update the timer if the mouse is not over the popup
            if (!isMouseOver)
            {
                // Clamped at 0 so the value stays within the bar's range; a ProgressBar throws
                // when given a Value below its Minimum.
                remainingTime = Math.Max(0, remainingTime - progressTimer.Interval);
                if (timerProgressBar != null && !timerProgressBar.IsDisposed)
                {
                    timerProgressBar.Value = remainingTime;
                }
                if (remainingTime <= 0)
                {
                    InitiateClose();
                }
            }
        }

        /// <summary>
        /// Runs its body only once, however many paths call it. It closes the menu, stops both
        /// timers and starts the slide-out, which ends in ClosePopup.
        /// </summary>
        private void InitiateClose()
        {
            if (!isClosing)
            {
                isClosing = true;

                // Close the dropdown if it's open
                if (dropdownMenu.Visible)
                {
                    dropdownMenu.Close();
                }

                progressTimer.Stop();
                mouseCheckTimer.Stop();
                StartSlideOutAnimation();
            }
        }

        /// <summary>
        /// Brought to the front so the button, which sits in mainPanel, draws above the card.
        /// </summary>
        private void ShowCloseButton()
        {
            if (btnClose != null && !btnClose.Visible)
            {
                btnClose.Visible = true;
                btnClose.BringToFront();
            }
        }

        private void HideCloseButton()
        {
            if (btnClose != null && btnClose.Visible)
            {
                btnClose.Visible = false;
            }
        }

        /// <summary>
        /// Moves the window 15 px right every 10 ms until it is 300 px right of where it began.
        /// That takes 20 ticks, after which the timer is disposed and the form is closed.
        /// </summary>
        private void StartSlideOutAnimation()
        {
            var timer = new Timer { Interval = 10 };
            // The target is fixed when the animation starts, so later moves of the window do not
            // shift it.
            var targetX = this.Location.X + 300;
            timer.Tick += (s, args) =>
            {
                if (this.Location.X < targetX)
                {
                    this.Location = new Point(this.Location.X + 15, this.Location.Y);
                }
                else
                {
                    timer.Stop();
                    timer.Dispose();
                    ClosePopup();
                }
            };
            timer.Start();
        }

        /// <summary>
        /// Sets the resting position 20 px in from the right edge and 40 px below the top of the
        /// primary screen's working area. OnLoad then slides the window into this spot.
        /// </summary>
        private void PositionPopup()
        {
            var screen = Screen.PrimaryScreen.WorkingArea;
            this.Location = new Point(screen.Right - this.Width - 20, screen.Top + 40);
        }

        /// <summary>
        /// Starts closing at once, then reports the dismissal through MixpanelService with a fixed
        /// notification type.
        /// </summary>
        private async void BtnClose_Click(object sender, EventArgs e)
        {
            InitiateClose();
            var eventProperties = new Dictionary<string, object>
            {
                ["Notification Type"] = "Mic Detection"
            };

            await MixpanelService.Instance.TrackEventAsync("Meeting Detection Notification Dismissed", eventProperties);
        }

        /// <summary>
        /// Final step of the slide-out. Any exception from disposing the timers or closing is
        /// swallowed.
        /// </summary>
        private void ClosePopup()
        {
            try
            {
                // First stop all timers
                progressTimer?.Stop();
                progressTimer?.Dispose();

                mouseCheckTimer?.Stop();
                mouseCheckTimer?.Dispose();

                // Close the form
                this.Close();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Moves the window 300 px to the right of the position set by PositionPopup. It then
        /// slides it back 15 px per 10 ms tick (20 ticks) and snaps it exactly onto the target.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Position off-screen initially
            this.Location = new Point(this.Location.X + 300, this.Location.Y);

            var slideTimer = new Timer { Interval = 10 };
            int targetX = this.Location.X - 300;
            slideTimer.Tick += (s, args) =>
            {
                if (this.Location.X > targetX)
                {
                    this.Location = new Point(this.Location.X - 15, this.Location.Y);
                }
                else
                {
                    this.Location = new Point(targetX, this.Location.Y);
                    slideTimer.Stop();
                    slideTimer.Dispose();
                }
            };
            slideTimer.Start();
        }

        /// <summary>
        /// Stops both timers and removes the subscriptions to the static SystemEvents and
        /// Settings.Default. This stops the closed form from being kept alive by them, and keeps
        /// their handlers from running against disposed controls.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Stop and dispose of timer
            progressTimer?.Stop();
            progressTimer?.Dispose();

            mouseCheckTimer?.Stop();
            mouseCheckTimer?.Dispose();

            SystemEvents.UserPreferenceChanged -= SystemEvents_UserPreferenceChanged;
            Settings.Default.PropertyChanged -= settingsChangedHandler;
            originalAppIconImage?.Dispose();
            base.OnFormClosing(e);
        }

        /// <summary>
        /// Fills the card with the scheme's horizontal gradient. Anti-aliasing and the high-quality
        /// modes smooth the drawing, and the card's Region does the clipping.
        /// </summary>
        private void PopupBg_Paint(object sender, PaintEventArgs e)
        {
            if (e?.Graphics == null) return;

            Control control = sender as Control;
            // Skips painting for a missing sender or a zero-sized control; LinearGradientBrush
            // cannot be built on an empty rectangle.
            if (control == null || control.Width <= 0 || control.Height <= 0) return;

            try
            {
                // Enable high-quality rendering for smooth corners
                Graphics g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.CompositingQuality = CompositingQuality.HighQuality;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;

                Rectangle rectangle = new Rectangle(0, 0, control.Width, control.Height);

                // Main background using current theme
                using (GraphicsPath path = CreateRoundedPath(0 * scaleFactor,
                       control.Width, control.Height))
                using (LinearGradientBrush brush = new LinearGradientBrush(
                    rectangle,
                    currentColorScheme.GradientStart, 
                    currentColorScheme.GradientEnd,    
                    LinearGradientMode.Horizontal))
                {
                    // The radius passed is 0, so CreateRoundedPath returns a plain rectangle. The
                    // rounded look comes from the Region set in SetupRoundedCorners.
                    g.FillPath(brush, path);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Here radius is a true corner radius and the arc box is twice it, unlike
        /// CreateRoundedRegion. A radius of 0 or less, or an empty size, gives a plain rectangle.
        /// </summary>
        private GraphicsPath CreateRoundedPath(float radius, int width, int height)
        {
            GraphicsPath path = new GraphicsPath();
            Rectangle rect = new Rectangle(0, 0, width, height);

            // Safety checks
            if (radius <= 0 || rect.Width <= 0 || rect.Height <= 0)
            {
                path.AddRectangle(rect);
                return path;
            }

            // Ensure radius isn't too large for the given dimensions
            int maxRadius = Math.Min(rect.Width, rect.Height) / 2;
            // Caps the radius at half the shorter side. For 395x76 and a radius of 50, maxRadius
            // is 38, so the diameter is 76 and the short sides become full semicircles.
            radius = Math.Min(radius, maxRadius);
            float diameter = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height));

            try
            {
                // Start a new figure
                path.StartFigure();

                // Only add arcs if diameter is valid
                if (rect.Width >= diameter && rect.Height >= diameter)
                {
                    // Top left arc
                    path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90);

                    // Top right arc
                    path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90);

                    // Bottom right arc
                    path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90);

                    // Bottom left arc
                    path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90);
                }
                else
                {
                    // Fall back to a simple rectangle if dimensions don't work
                    path.AddRectangle(rect);
                }

                // Closes the figure back to the top-left arc's start point.
                path.CloseFigure();
            }
            catch (Exception)
            {
                // Fall back to a simple rectangle if anything goes wrong
                path.Reset();
                // After any exception the partial path is cleared and replaced with the full
                // rectangle, so callers always get something they can fill.
                path.AddRectangle(rect);
            }

            return path;
        }

        private void lblMicDetected_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Attached to btnClose by InitializeComponent; it does nothing.
        /// </summary>
        private void btnClose_Click_1(object sender, EventArgs e)
        {

        }

        private void mainPanel_Paint(object sender, PaintEventArgs e)
        {

        }

        /// <summary>
        /// components owns the ContextMenuStrip, because the menu was created with it as container.
        /// Disposing components therefore disposes the menu too.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the tree form → mainPanel → (btnClose, PopupBg) → buttons, labels and icon.
        /// SetupRoundedCorners and SetupProgressBar depend on this shape: PopupBg must be a child
        /// of the form's first Panel. The colors, images and label text set here are overwritten at
        /// run time by ApplyColorScheme and SetupPopup.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            dropdownMenu = new ContextMenuStrip(components);
            menuStartWithTemplate = new ToolStripMenuItem();
            menuNotificationSettings = new ToolStripMenuItem();
            showAllMeetings = new ToolStripMenuItem();
            btnClose = new Button();
            mainPanel = new Panel();
            PopupBg = new Panel();
            btnDropDownMenu = new Button();
            btnInstantMeeting = new Button();
            lblAppName = new Label();
            lblMicDetected = new Label();
            appIcon = new PictureBox();
            dropdownMenu.SuspendLayout();
            mainPanel.SuspendLayout();
            PopupBg.SuspendLayout();
            ((ISupportInitialize)appIcon).BeginInit();
            SuspendLayout();
            // 
            // dropdownMenu
            // 
            dropdownMenu.BackColor = Color.FromArgb(45, 45, 48);
            dropdownMenu.ImageScalingSize = new Size(20, 20);
            dropdownMenu.Name = "dropdownMenu";
            dropdownMenu.Size = new Size(265, 52);
            // 
            // menuStartWithTemplate
            // 
            menuStartWithTemplate.BackColor = Color.FromArgb(45, 45, 48);
            menuStartWithTemplate.Font = new Font("Segoe UI", 9F);
            menuStartWithTemplate.ForeColor = Color.White;
            menuStartWithTemplate.Name = "menuStartWithTemplate";
            menuStartWithTemplate.Size = new Size(264, 24);
            menuStartWithTemplate.Text = "Start lorbetra with template";
            // 
            // menuNotificationSettings
            // 
            menuNotificationSettings.BackColor = Color.FromArgb(45, 45, 48);
            menuNotificationSettings.Font = new Font("Segoe UI", 9F);
            menuNotificationSettings.ForeColor = Color.White;
            menuNotificationSettings.Name = "menuNotificationSettings";
            menuNotificationSettings.Size = new Size(264, 24);
            menuNotificationSettings.Text = "Notification settings";
            // 
            // showAllMeetings
            // 
            showAllMeetings.BackColor = Color.FromArgb(45, 45, 48);
            showAllMeetings.Font = new Font("Segoe UI", 9F);
            showAllMeetings.ForeColor = Color.White;
            showAllMeetings.Name = "menuNotificationSettings";
            showAllMeetings.Size = new Size(264, 24);
            showAllMeetings.Text = "Show all meetings";
            // 
            // btnClose
            // 
            btnClose.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            btnClose.BackColor = Color.FromArgb(56, 56, 56);
            btnClose.FlatAppearance.BorderSize = 0;
            btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 74);
            btnClose.FlatStyle = FlatStyle.Flat;
            btnClose.Font = new Font("Segoe UI", 7.8F, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnClose.ForeColor = Color.LightGray;
            btnClose.Image = Properties.Resources.ic_close_white;
            btnClose.Location = new Point(2, 7);
            btnClose.Margin = new Padding(3, 4, 3, 4);
            btnClose.Name = "btnClose";
            btnClose.Size = new Size(32, 32);
            btnClose.TabIndex = 3;
            btnClose.UseVisualStyleBackColor = false;
            btnClose.Visible = false;
            btnClose.Click += btnClose_Click_1;
            // 
            // mainPanel
            // 
            mainPanel.BackColor = Color.Transparent;
            mainPanel.Controls.Add(btnClose);
            mainPanel.Controls.Add(PopupBg);
            mainPanel.Location = new Point(0, -6);
            mainPanel.Margin = new Padding(3, 4, 3, 4);
            mainPanel.Name = "mainPanel";
            mainPanel.Size = new Size(423, 109);
            mainPanel.TabIndex = 0;
            mainPanel.Paint += mainPanel_Paint;
            // 
            // PopupBg
            // 
            PopupBg.BackColor = Color.Transparent;
            PopupBg.Controls.Add(btnDropDownMenu);
            PopupBg.Controls.Add(btnInstantMeeting);
            PopupBg.Controls.Add(lblAppName);
            PopupBg.Controls.Add(lblMicDetected);
            PopupBg.Controls.Add(appIcon);
            PopupBg.Location = new Point(12, 18);
            PopupBg.Name = "PopupBg";
            PopupBg.Size = new Size(395, 76);
            PopupBg.TabIndex = 6;
            PopupBg.Paint += PopupBg_Paint;
            // 
            // btnDropDownMenu
            // 
            btnDropDownMenu.BackColor = Color.FromArgb(175, 82, 222);
            btnDropDownMenu.FlatAppearance.BorderSize = 0;
            btnDropDownMenu.FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 70, 230);
            btnDropDownMenu.FlatStyle = FlatStyle.Flat;
            btnDropDownMenu.Font = new Font("Segoe UI Semibold", 8F, FontStyle.Bold);
            btnDropDownMenu.ForeColor = Color.Black;
            btnDropDownMenu.Image = Properties.Resources.ic_keyboard_arrow_down_dark;
            btnDropDownMenu.Location = new Point(330, 22);
            btnDropDownMenu.Margin = new Padding(3, 4, 3, 4);
            btnDropDownMenu.Name = "btnDropDownMenu";
            btnDropDownMenu.Size = new Size(39, 32);
            btnDropDownMenu.TabIndex = 8;
            btnDropDownMenu.UseVisualStyleBackColor = false;
            // 
            // btnInstantMeeting
            // 
            btnInstantMeeting.BackColor = Color.FromArgb(175, 82, 222);
            btnInstantMeeting.FlatAppearance.BorderSize = 0;
            btnInstantMeeting.FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 70, 230);
            btnInstantMeeting.FlatStyle = FlatStyle.Flat;
            btnInstantMeeting.Font = new Font("Segoe UI Semibold", 8F, FontStyle.Bold);
            btnInstantMeeting.ForeColor = Color.Black;
            btnInstantMeeting.Location = new Point(246, 22);
            btnInstantMeeting.Margin = new Padding(3, 4, 3, 4);
            btnInstantMeeting.Name = "btnInstantMeeting";
            btnInstantMeeting.Size = new Size(83, 32);
            btnInstantMeeting.TabIndex = 7;
            btnInstantMeeting.Text = "Start Lorbetra";
            btnInstantMeeting.UseVisualStyleBackColor = false;
            // 
            // lblAppName
            // 
            lblAppName.AutoSize = true;
            lblAppName.Font = new Font("Segoe UI Semibold", 7.5F, FontStyle.Bold);
            lblAppName.ForeColor = SystemColors.ButtonFace;
            lblAppName.Location = new Point(84, 38);
            lblAppName.Name = "lblAppName";
            lblAppName.Size = new Size(56, 17);
            lblAppName.TabIndex = 7;
            lblAppName.Text = "Chrome";
            // 
            // lblMicDetected
            // 
            lblMicDetected.AutoSize = true;
            lblMicDetected.Font = new Font("Segoe UI", 8F, FontStyle.Bold);
            lblMicDetected.ForeColor = SystemColors.ButtonFace;
            lblMicDetected.Location = new Point(83, 19);
            lblMicDetected.Name = "lblMicDetected";
            lblMicDetected.Size = new Size(128, 19);
            lblMicDetected.TabIndex = 6;
            lblMicDetected.Text = "Meeting Detected";
            // 
            // appIcon
            // 
            appIcon.BackColor = Color.Transparent;
            appIcon.Image = Properties.Resources.ic_lorbetra_notification_purple;
            appIcon.Location = new Point(28, 16);
            appIcon.Name = "appIcon";
            appIcon.Size = new Size(44, 44);
            appIcon.SizeMode = PictureBoxSizeMode.StretchImage;
            appIcon.TabIndex = 5;
            appIcon.TabStop = false;
            // 
            // NotificationPopup
            // 
            AutoScaleDimensions = new SizeF(8F, 20F);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.Black;
            ClientSize = new Size(420, 101);
            Controls.Add(mainPanel);
            FormBorderStyle = FormBorderStyle.None;
            Location = new Point(19, 19);
            Margin = new Padding(3, 4, 3, 4);
            Name = "NotificationPopup";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            dropdownMenu.ResumeLayout(false);
            mainPanel.ResumeLayout(false);
            PopupBg.ResumeLayout(false);
            PopupBg.PerformLayout();
            ((ISupportInitialize)appIcon).EndInit();
            ResumeLayout(false);
        }
    }
}
