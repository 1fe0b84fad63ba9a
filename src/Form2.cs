using System;
using System.Drawing;
using System.Windows.Forms;
using System.Web;

namespace Lorbetra
{
    public partial class Form2 : Form
    {
        private Form1 mainForm;
        private AudioRecorder audioRecorder;
        private bool isDragging = false;
        private bool wasDragged = false;
        private Point lastCursor;
        private Point lastForm;
        /// <summary>
        /// The drag threshold is recalculated from DeviceDpi by UpdateScalingFactors. The base
        /// value is 5 pixels at 96 DPI.
        /// </summary>
        private int DragThreshold; // Drag threshold (adjusted for DPI)
        private int CornerRadius; // Corner radius (adjusted for DPI)
        private int BaseCornerRadius = 12; // Base corner radius at 96 DPI
        private int BaseButtonCornerRadius = 16; // Base button corner radius at 96 DPI
        /// <summary>
        /// This mic-only gain is applied before clamping to 1. The speaker uses a fixed 1.2
        /// instead.
        /// </summary>
        private float amplification = 2f;
        private float currentMicLoudness = 0f;
        private float currentSpeakerLoudness = 0f;
        
        // Store meeting status for color scheme use
        private string currentMeetingStatus = "default"; // "resume", "pause", or "default"
        
        // Color scheme system
        public ColorScheme currentColorScheme;
        public ColorScheme darkColorScheme = new ColorScheme
        {
            GradientStart = Color.FromArgb(40, 30, 67),
            GradientEnd = Color.FromArgb(35, 66, 99),
            ShadowColor = Color.FromArgb(15, 0, 0, 0),
            FinishButtonBackground = Color.FromArgb(137, 208, 241),
            FinishButtonText = Color.Black,
            FinishButtonHover = Color.FromArgb(73, 197, 255),
            FinishButtonTextHover = Color.Black,
            PlayPauseButtonBorder = Color.FromArgb(248, 250, 252),
            PlayPauseButtonText = Color.FromArgb(248, 250, 252),
            MicSpeakerIcons = Color.FromArgb(248, 250, 252),
            MicSpeakerTopColor = Color.FromArgb(248, 250, 252),
            MicSpeakerBottomColor = Color.FromArgb(125, 189, 219),
            PlayPauseButtonHover = Color.FromArgb(248, 250, 252),
            PlayPauseButtonTextHover = Color.FromArgb(2, 6, 23), // Dark text on hover
            FormBackground = Color.FromArgb(33, 30, 41),
            LorbetraLogo = Color.White,
            CustomAudioBars = Color.White
        };
        
        public ColorScheme lightColorScheme = new ColorScheme
        {
            GradientStart = Color.FromArgb(223, 209, 251), // #dfd1fb
            GradientEnd = Color.FromArgb(255, 233, 233), // #ffe9e9
            ShadowColor = Color.FromArgb(20, 0, 0, 0),
            FinishButtonBackground = Color.FromArgb(124, 98, 196),
            FinishButtonText = Color.FromArgb(248, 250, 252),
            FinishButtonHover = Color.FromArgb(73, 197, 255),
            FinishButtonTextHover = Color.FromArgb(248, 250, 252),
            PlayPauseButtonBorder = Color.FromArgb(2, 6, 23),
            PlayPauseButtonText = Color.FromArgb(2, 6, 23),
            MicSpeakerIcons = Color.FromArgb(56, 44, 87),
            MicSpeakerTopColor = Color.FromArgb(197, 176, 255), // Lighter version of FinishButtonBackground for visibility
            MicSpeakerBottomColor = Color.FromArgb(113, 89, 179),
            PlayPauseButtonHover = Color.FromArgb(2, 6, 23),
            PlayPauseButtonTextHover = Color.FromArgb(2, 6, 23),
            FormBackground = Color.FromArgb(250, 250, 250),
            LorbetraLogo = Color.FromArgb(124, 98, 196), // Purple logo for light theme
            CustomAudioBars = Color.FromArgb(124, 98, 196) // Purple bars for light theme
        };
        
        // Store original images
        private Image originalPictureBox1Image;
        private Image originalMicIconImage = Properties.Resources.ic_mic_white; // White mic from resources
        private Image originalSpeakerIconImage = Properties.Resources.ic_speak_white; // White speaker from resources
        
        // Flag to skip theme updates during move operations
        private bool skipThemeUpdatesOnMove = false;
        // DPI seen by the last OnMove check; a move to a monitor with another DPI differs from it.
        private float lastMoveDpi;

        public Form2(Form1 mainForm, AudioRecorder audioRecorder)
        {
            InitializeComponent();
            this.mainForm = mainForm;
            this.audioRecorder = audioRecorder;
            this.Click += new EventHandler(FloatingBoxForm_Click);
            // Enable DPI scaling
            this.AutoScaleMode = AutoScaleMode.Dpi;
            // Detect and apply theme
            DetectAndApplyTheme();
            UpdateScalingFactors();
            lastMoveDpi = this.DeviceDpi;
            SetupControlDragHandlers();
            // Initialize button corner radius
            UpdateButtonCornerRadius();
            // Subscribe to DPI changed event - handled by OnDpiChanged override
            // Subscribe to system display settings changes (fast-changing DPI/scaling)
            Microsoft.Win32.SystemEvents.DisplaySettingsChanged += SystemEvents_DisplaySettingsChanged;
            // Subscribe to system theme change events (for dark/light theme)
            Microsoft.Win32.SystemEvents.UserPreferenceChanged += SystemEvents_UserPreferenceChanged;
        }

        private void DetectAndApplyTheme()
        {
            // Use Settings.Default.Theme instead of DetectSystemTheme
            currentColorScheme = Properties.Settings.Default.Theme == "light" ? lightColorScheme : darkColorScheme;
            ApplyColorScheme();
        }

        public void ApplyColorScheme()
        {
            try
            {
                // Apply background color
                this.BackColor = currentColorScheme.FormBackground;
                
                // Update button colors
                if (finishBtn != null)
                {
                    finishBtn.BackColor = currentColorScheme.FinishButtonBackground;
                    finishBtn.BackgroundColor = currentColorScheme.FinishButtonBackground;
                    finishBtn.TextColor = currentColorScheme.FinishButtonText;
                    // Ensure button state matches the current status (enable only if resume, disable if pause)
                    if (currentMeetingStatus == "resume")
                    {
                        finishBtn.Disabled = false;
                        finishBtn.Opacity = 1.0f;
                    }
                    else
                    {
                        finishBtn.Disabled = true;
                        finishBtn.Opacity = 0.6f;
                    }
                }

                if (playPauseBtn != null)
                {
                    playPauseBtn.BorderColor = currentColorScheme.PlayPauseButtonBorder;
                    playPauseBtn.TextColor = currentColorScheme.PlayPauseButtonText;
                    playPauseBtn.HoverTextColor = currentColorScheme.PlayPauseButtonTextHover;
                }

                // Tint Lorbetra logo (pictureBox1)
                if (pictureBox1 != null && originalPictureBox1Image != null)
                {
                    // Dispose old tinted image if it exists (but not the original)
                    // Note: checking if image is different from original
                    if (pictureBox1.Image != null && pictureBox1.Image != originalPictureBox1Image)
                    {
                        pictureBox1.Image.Dispose();
                    }
                    pictureBox1.Image = TintImage(originalPictureBox1Image, currentColorScheme.LorbetraLogo);
                }

                // Tint mic and speaker icons
                if (micIcon != null && speakerIcon != null)
                {
                    // Mic and speaker icons always tint from the white resource images.
                    // Multiplying white by the tint gives exactly the scheme color.
                    // The tinted images they replace are disposed; the originals are kept apart.
                    micIcon.Image?.Dispose();
                    micIcon.Image = TintImage(originalMicIconImage, currentColorScheme.MicSpeakerIcons);
                    speakerIcon.Image?.Dispose();
                    speakerIcon.Image = TintImage(originalSpeakerIconImage, currentColorScheme.MicSpeakerIcons);
                }

                // Update audio bars
                if (micVerticalBar != null)
                {
                    micVerticalBar.BottomColor = currentColorScheme.MicSpeakerBottomColor;
                    micVerticalBar.TopColor = currentColorScheme.MicSpeakerTopColor;
                }

                if (speakerVerticalBar != null)
                {
                    speakerVerticalBar.BottomColor = currentColorScheme.MicSpeakerBottomColor;
                    speakerVerticalBar.TopColor = currentColorScheme.MicSpeakerTopColor;
                }

                // Invalidate to repaint with new gradients (skip during drag to prevent lag)
                if (!isDragging)
                {
                    this.Invalidate();
                }
            }
            catch (Exception)
            {
            }
        }
        private void SystemEvents_UserPreferenceChanged(object sender, Microsoft.Win32.UserPreferenceChangedEventArgs e)
        {
            // Only General and VisualStyle changes re-read the theme. Other preference categories
            // are ignored.
            if (e.Category == Microsoft.Win32.UserPreferenceCategory.General || 
                e.Category == Microsoft.Win32.UserPreferenceCategory.VisualStyle)
            {
                // Marshal to the UI thread
                if (InvokeRequired)
                {
                    BeginInvoke(new Action(() => SystemEvents_UserPreferenceChanged(sender, e)));
                    return;
                }
                
                try
                {
                    DetectAndApplyTheme();
                }
                catch (Exception)
                {
                }
            }
        }

        private void Form2_Load(object sender, EventArgs e)
        {
            // Ensure button has correct corner radius
            UpdateButtonCornerRadius();
            // Create initial rounded region
            UpdateRoundedRegion();
            // Store original image
            if (pictureBox1 != null && pictureBox1.Image != null)
            {
                // The logo is captured here rather than in the constructor, so the constructor's
                // ApplyColorScheme leaves the logo untinted. Every later tint starts from this
                // untouched image, not from an earlier tinted copy.
                originalPictureBox1Image = pictureBox1.Image;
            }
            // Initialize button text based on current meeting status
            UpdateButtonText();
            // Apply color scheme on load
            ApplyColorScheme();
            // Setup control drag handlers
            SetupControlDragHandlers();
        }

        
        private void UpdateScalingFactors()
        {
            // Sizes are authored for 96 DPI. At 144 DPI the scale is 1.5, giving a drag threshold
            // of 7 and a corner radius of 18. Math.Max keeps both at 1 or more.
            float dpiScale = this.DeviceDpi / 96f;
            
            // Update drag threshold based on DPI
            DragThreshold = Math.Max(1, (int)(5 * dpiScale));
            
            // Update corner radius based on DPI
            CornerRadius = Math.Max(1, (int)(BaseCornerRadius * dpiScale));
        }

        private void UpdateRoundedRegion()
        {
            UpdateScalingFactors();
            
            // Ensure radius is reasonable for component size
            int maxRadius = Math.Min(this.Width, this.Height) / 2;
            int actualRadius = Math.Min(CornerRadius, maxRadius);
            
            // Remove existing region
            if (this.Region != null)
            {
                // The old Region is disposed before it is replaced, because each resize or DPI
                // change builds a new one.
                this.Region.Dispose();
            }
            
            // Create new rounded region
            this.Region = CreateRoundedRegion(actualRadius);
        }
        
        private void UpdateButtonCornerRadius()
        {
            float dpiScale = this.DeviceDpi / 96f;
            // Buttons use a base radius of 16, so 144 DPI gives 24. This value overrides the fixed
            // 16 set in the designer.
            int buttonCornerRadius = Math.Max(1, (int)(BaseButtonCornerRadius * dpiScale));
            
            if (playPauseBtn != null)
            {
                playPauseBtn.BorderRadius = buttonCornerRadius;
            }
            if (finishBtn != null)
            {
                finishBtn.BorderRadius = buttonCornerRadius;
            }
        }



        private Region CreateRoundedRegion(int radius)
        {
            if (this.Width <= 0 || this.Height <= 0)
            {
                // A zero or negative size produces a 1x1 region, because a rounded path cannot be
                // built from an empty rectangle.
                return new Region(new Rectangle(0, 0, 1, 1));
            }

            using (System.Drawing.Drawing2D.GraphicsPath path = CreateRoundedPath(radius, new Rectangle(0, 0, this.Width, this.Height)))
            {
                // The Region copies the path geometry, so disposing the path after this line is
                // safe.
                return new Region(path);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            
            if (e == null || e.Graphics == null || this.Width <= 0 || this.Height <= 0)
                return;

            // Get DPI-aware corner radius
            float dpiScale = this.DeviceDpi / 96f;
            // The radius is recomputed from BaseCornerRadius at the current DPI, so it matches
            // UpdateRoundedRegion. The painted edge then lines up with the clipped window shape.
            int actualRadius = Math.Max(1, (int)(BaseCornerRadius * dpiScale));
            
            // Ensure radius is reasonable for component size
            int maxRadius = Math.Min(this.Width, this.Height) / 2;
            actualRadius = Math.Min(actualRadius, maxRadius);

            // Create rounded path
            using (System.Drawing.Drawing2D.GraphicsPath path = CreateRoundedPath(actualRadius, new Rectangle(0, 0, this.Width, this.Height)))
            {
                // The paint event owns this Graphics, so it is not disposed here.
                Graphics g = e.Graphics;
                {
                    // Enable anti-aliasing for smooth, rounded corners
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                    g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                    g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                    
                    // Fill the rounded path with the shadow color first
                    using (System.Drawing.SolidBrush shadowBrush = new System.Drawing.SolidBrush(currentColorScheme.ShadowColor))
                    {
                        g.FillPath(shadowBrush, path);
                    }
                    
                    // Create horizontal gradient brush and clip to rounded path
                    using (System.Drawing.Drawing2D.LinearGradientBrush gradientBrush = new System.Drawing.Drawing2D.LinearGradientBrush(
                        new Rectangle(0, 0, this.Width, this.Height),
                        currentColorScheme.GradientStart, // Start color
                        currentColorScheme.GradientEnd, // End color
                        System.Drawing.Drawing2D.LinearGradientMode.Horizontal))
                    {
                        // Fill the rounded path with the gradient
                        g.FillPath(gradientBrush, path);
                    }
                }
            }
        }

        private System.Drawing.Drawing2D.GraphicsPath CreateRoundedPath(int radius, Rectangle rect)
        {
            System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath();
            
            // Validate inputs
            if (radius <= 0 || rect.Width <= 0 || rect.Height <= 0)
            {
                // A zero radius or an empty rectangle gives a plain rectangle, so callers always
                // receive a usable path.
                path.AddRectangle(rect);
                return path;
            }
            
            // Ensure radius doesn't exceed half of the smallest dimension
            int maxRadius = Math.Min(rect.Width, rect.Height) / 2;
            radius = Math.Min(radius, maxRadius);
            
            // The diameter is twice the capped radius, further limited to the shorter side.
            // Example: radius 18 gives a 36-pixel arc box.
            float diameter = Math.Min(radius * 2f, Math.Min(rect.Width, rect.Height));
            
            try
            {
                // StartFigure ensures proper path continuity
                path.StartFigure();
                
                if (rect.Width >= diameter && rect.Height >= diameter)
                {
                    // Add arcs for rounded corners (top-left, top-right, bottom-right, bottom-left)
                    path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90);
                    path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90);
                    path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90);
                    path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90);
                }
                else
                {
                    // Fallback to rectangle if too small
                    path.AddRectangle(rect);
                }
                
                // CloseFigure adds the final left edge, from the bottom-left arc back to the
                // top-left arc.
                path.CloseFigure();
            }
            catch (Exception)
            {
                // Fallback: just add a rectangle
                path.Reset();
                path.AddRectangle(rect);
            }
            
            return path;
        }

        /// <summary>
        /// Creates a tinted version of the source image using a single tint color.
        /// Similar to Android's tintColor functionality.
        /// </summary>
        public static Image TintImage(Image source, Color tintColor)
        {
            if (source == null)
                return null;

            // The bitmap has the source's pixel size. Drawing uses pixel units, so there is no
            // rescaling.
            Bitmap tinted = new Bitmap(source.Width, source.Height);
            using (Graphics g = Graphics.FromImage(tinted))
            {
                // Set high quality rendering
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;

                // Extract RGB components from tint color
                float red = tintColor.R / 255f;
                float green = tintColor.G / 255f;
                float blue = tintColor.B / 255f;
                float alpha = tintColor.A / 255f;

                // Create color matrix to tint the image
                // Using a matrix that multiplies each channel by the tint color
                // This preserves the alpha channel and applies the tint
                System.Drawing.Imaging.ColorMatrix colorMatrix = new System.Drawing.Imaging.ColorMatrix(new float[][]
                {
                    new float[] { red, 0, 0, 0, 0 },
                    new float[] { 0, green, 0, 0, 0 },
                    new float[] { 0, 0, blue, 0, 0 },
                    new float[] { 0, 0, 0, alpha, 0 },
                    new float[] { 0, 0, 0, 0, 1 }
                });

                using (System.Drawing.Imaging.ImageAttributes attributes = new System.Drawing.Imaging.ImageAttributes())
                {
                    attributes.SetColorMatrix(colorMatrix, System.Drawing.Imaging.ColorMatrixFlag.Default,
                        System.Drawing.Imaging.ColorAdjustType.Bitmap);

                    // Draw the image with tinting
                    g.DrawImage(source,
                        new Rectangle(0, 0, source.Width, source.Height),
                        0, 0, source.Width, source.Height,
                        GraphicsUnit.Pixel,
                        attributes);
                }
            }

            return tinted;
        }


        protected override void OnDpiChanged(DpiChangedEventArgs e)
        {
            // After the base handler runs, scaling factors come first because UpdateRoundedRegion
            // and the button radius depend on them.
            base.OnDpiChanged(e);
            // Update DPI-dependent values
            UpdateScalingFactors();
            UpdateButtonCornerRadius();
            UpdateRoundedRegion();
            ApplyColorScheme(); // Re-apply tinting with new DPI
            this.Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Update rounded region when form is resized
            if (this.Width > 0 && this.Height > 0)
            {
                UpdateRoundedRegion();
            }
        }

        private void SystemEvents_DisplaySettingsChanged(object sender, EventArgs e)
        {
            // Fast-changing DPI/scaling - update immediately
            // Marshal to the UI thread
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => SystemEvents_DisplaySettingsChanged(sender, e)));
                return;
            }
            
            // Display changes update only the geometry. Colors do not depend on screen settings.
            try
            {
                UpdateScalingFactors();
                UpdateButtonCornerRadius();
                UpdateRoundedRegion();
                this.Invalidate();
            }
            catch (Exception)
            {
            }
        }
        
        protected override void OnMove(EventArgs e)
        {
            base.OnMove(e);
            
            // Skip expensive operations during drag to prevent lag
            if (isDragging)
            {
                return;
            }
            
            // Check if DPI changed when form is moved to a different monitor
            try
            {
                float currentDpi = this.DeviceDpi;
                UpdateScalingFactors();
                if (Math.Abs(currentDpi - lastMoveDpi) > 0.1f)
                {
                    lastMoveDpi = currentDpi;
                    UpdateButtonCornerRadius();
                    UpdateRoundedRegion();
                    ApplyColorScheme();
                }
            }
            catch (Exception)
            {
            }
        }

        private void FloatingBoxForm_Click(object sender, EventArgs e)
        {
            // Only handle click if not dragging
            if (wasDragged == false)
            {
                // Access the field or property directly
                if (mainForm != null)
                {
                    // If minimized, maximize it first
                    if (mainForm.WindowState == FormWindowState.Minimized)
                    {
                        mainForm.WindowState = FormWindowState.Maximized;
                    }
                    // Show and activate
                    mainForm.Show();
                    mainForm.Activate();
                }
            }
        }

        private void FloatingBoxForm_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                // MouseDown, MouseMove and MouseUp from the form and from every child control
                // share these fields. A drag can start on any of them and keeps going while the
                // cursor crosses between them.
                isDragging = true;
                wasDragged = false;
                // Screen coordinates from Cursor.Position are used instead of e.Location. The form
                // moves during the drag, and child controls would report coordinates in their own
                // space.
                lastCursor = Cursor.Position;
                lastForm = this.Location;
            }
        }

        private void FloatingBoxForm_MouseMove(object sender, MouseEventArgs e)
        {
            if (isDragging == true)
            {
                Point currentCursor = Cursor.Position; // Get the current cursor position directly
                // The offset is measured from the cursor position at MouseDown, not from the
                // previous move. Adding it to lastForm keeps the panel under the same grab point,
                // with no drift from rounding.
                Point offset = Point.Subtract(currentCursor, new Size(lastCursor)); // Use Size to handle subtraction correctly

                // Only start dragging if mouse moved more than threshold
                if (Math.Abs(offset.X) > DragThreshold || Math.Abs(offset.Y) > DragThreshold)
                {
                    // Once set, wasDragged stays true until the next left MouseDown. This stops
                    // the Click that follows the release of a drag from restoring the main window.
                    wasDragged = true;
                    this.Location = Point.Add(lastForm, new Size(offset)); // Use Size for addition to match the expected Point object
                }
            }
        }

        private void FloatingBoxForm_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                isDragging = false;
            }
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            // Only handle click if not dragging
            if (wasDragged == false)
            {
                // Access the field or property directly
                if (mainForm != null)
                {
                    // If minimized, maximize it first
                    if (mainForm.WindowState == FormWindowState.Minimized)
                    {
                        mainForm.WindowState = FormWindowState.Maximized;
                    }
                    // Show and activate
                    mainForm.Show();
                    mainForm.Activate();
                }
            }
        }

        private void customAudioBars_Click(object sender, EventArgs e)
        {
            // Only handle click if not dragging
            if (wasDragged == false)
            {
                // Access the field or property directly
                if (mainForm != null)
                {
                    // If minimized, maximize it first
                    if (mainForm.WindowState == FormWindowState.Minimized)
                    {
                        mainForm.WindowState = FormWindowState.Maximized;
                    }
                    // Show and activate
                    mainForm.Show();
                    mainForm.Activate();
                }
            }
        }

        private void pictureBox2_Click(object sender, EventArgs e)
        {
            // Calling base.OnClick raises the form's Click event, so this control reuses
            // FloatingBoxForm_Click and the same drag check.
            base.OnClick(e); // Handle Click Event
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                
                // Clean up region
                if (this.Region != null)
                {
                    this.Region.Dispose();
                }
                
                // Clean up original image
                if (originalPictureBox1Image != null)
                {
                    originalPictureBox1Image.Dispose();
                }

                // Unsubscribe from events to prevent memory leaks
                if (audioRecorder != null)
                {
                    // The recorder can outlive this panel, so its loudness handlers are removed
                    // here. Otherwise they would keep writing to disposed bars.
                    audioRecorder.MicrophoneLoudnessChanged -= OnMicrophoneLoudnessChanged;
                    audioRecorder.SpeakerLoudnessChanged -= OnSpeakerLoudnessChanged;
                }
                
                // Unsubscribe from DPI events
                Microsoft.Win32.SystemEvents.DisplaySettingsChanged -= SystemEvents_DisplaySettingsChanged;
                Microsoft.Win32.SystemEvents.UserPreferenceChanged -= SystemEvents_UserPreferenceChanged;
                
                // Unsubscribe form drag event handlers
                this.MouseDown -= FloatingBoxForm_MouseDown;
                this.MouseMove -= FloatingBoxForm_MouseMove;
                this.MouseUp -= FloatingBoxForm_MouseUp;
                
                // Unsubscribe control drag event handlers
                if (pictureBox1 != null)
                {
                    pictureBox1.MouseDown -= FloatingBoxForm_MouseDown;
                    pictureBox1.MouseMove -= FloatingBoxForm_MouseMove;
                    pictureBox1.MouseUp -= FloatingBoxForm_MouseUp;
                }
                
                if (micIcon != null)
                {
                    micIcon.MouseDown -= FloatingBoxForm_MouseDown;
                    micIcon.MouseMove -= FloatingBoxForm_MouseMove;
                    micIcon.MouseUp -= FloatingBoxForm_MouseUp;
                }
                
                if (speakerIcon != null)
                {
                    speakerIcon.MouseDown -= FloatingBoxForm_MouseDown;
                    speakerIcon.MouseMove -= FloatingBoxForm_MouseMove;
                    speakerIcon.MouseUp -= FloatingBoxForm_MouseUp;
                }
                
                if (micVerticalBar != null)
                {
                    micVerticalBar.MouseDown -= FloatingBoxForm_MouseDown;
                    micVerticalBar.MouseMove -= FloatingBoxForm_MouseMove;
                    micVerticalBar.MouseUp -= FloatingBoxForm_MouseUp;
                }
                
                if (speakerVerticalBar != null)
                {
                    speakerVerticalBar.MouseDown -= FloatingBoxForm_MouseDown;
                    speakerVerticalBar.MouseMove -= FloatingBoxForm_MouseMove;
                    speakerVerticalBar.MouseUp -= FloatingBoxForm_MouseUp;
                }
            }
            base.Dispose(disposing);
        }


        private async void playPauseBtn_Click(object sender, EventArgs e)
        {
            try
            {
                if (currentMeetingStatus.ToLower() == "resume")
                {
                    // Call the public PauseMeetingFromOverlay method from Form1
                    await mainForm.PauseMeetingFromOverlay();
                }
                else
                {
                    // Call the public ResumeMeetingFromOverlay method from Form1
                    await mainForm.ResumeMeetingFromOverlay();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private async void finishBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // Finish acts only during an active or paused meeting. In "default" the click does
                // nothing.
                if (currentMeetingStatus == "resume" || currentMeetingStatus == "pause")
                {
                    // Call the public StopMeetingFromOverlay method from Form1
                    await mainForm.StopMeetingFromOverlay();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Called when meeting status changes to update button text and apply appropriate color scheme.
        /// </summary>
        public void OnMeetingStatusChanged(string newStatus)
        {
            // Marshal to the UI thread
            if (InvokeRequired)
            {
                BeginInvoke(new Action<string>(OnMeetingStatusChanged), newStatus);
                return;
            }
            
            // A null status is stored as "default", so the later ToLower and comparisons never see
            // null.
            currentMeetingStatus = newStatus ?? "default";
            UpdateButtonText();
        }

        private void UpdateButtonText()
        {
            try
            {
                if (playPauseBtn == null)
                {
                    return;
                }

                // Subscribe to loudness events for live updates
                audioRecorder.MicrophoneLoudnessChanged -= OnMicrophoneLoudnessChanged;
                audioRecorder.MicrophoneLoudnessChanged += OnMicrophoneLoudnessChanged;
                audioRecorder.SpeakerLoudnessChanged -= OnSpeakerLoudnessChanged;
                audioRecorder.SpeakerLoudnessChanged += OnSpeakerLoudnessChanged;
                
                switch (currentMeetingStatus.ToLower())
                {
                    case "resume":
                        playPauseBtn.Text = "Pause";
                        ApplyColorScheme();
                        break;
                    case "pause":
                        // Hide bars by setting level to 0
                        micVerticalBar.Level = 0f;
                        speakerVerticalBar.Level = 0f;
                        playPauseBtn.Text = "Resume";
                        // Restore original colors
                        ApplyColorScheme();
                        break;
                    default:
                        // Hide bars by setting level to 0
                        micVerticalBar.Level = 0f;
                        speakerVerticalBar.Level = 0f;
                        playPauseBtn.Text = "Pause";
                        // Restore original colors
                        ApplyColorScheme();
                        break;
                }
                
                // Trigger repaint (skip during drag to prevent lag)
                if (!isDragging)
                {
                    playPauseBtn.Invalidate();
                }
            }
            catch (Exception)
            {
            }
        }

        private void OnMicrophoneLoudnessChanged(float micLoudness)
        {
            // Update mic level
            currentMicLoudness = Math.Min(1f, micLoudness * amplification);
            micVerticalBar.Level = (float)Math.Round(currentMicLoudness * 40) / 40.0f;
        }
        
        private void OnSpeakerLoudnessChanged(float speakerLoudness)
        {
            // Update speaker level  
            currentSpeakerLoudness = Math.Min(1f, speakerLoudness * 1.2f); // Slight boost for speaker visibility
            speakerVerticalBar.Level = (float)Math.Round(currentSpeakerLoudness * 40) / 40.0f;
        }
        

        private void SetupControlDragHandlers()
        {
            // Subscribe form drag event handlers
            this.MouseDown += FloatingBoxForm_MouseDown;
            this.MouseMove += FloatingBoxForm_MouseMove;
            this.MouseUp += FloatingBoxForm_MouseUp;
            
            // Subscribe control drag event handlers
            if (pictureBox1 != null)
            {
                pictureBox1.MouseDown += FloatingBoxForm_MouseDown;
                pictureBox1.MouseMove += FloatingBoxForm_MouseMove;
                pictureBox1.MouseUp += FloatingBoxForm_MouseUp;
            }
            
            if (micIcon != null)
            {
                micIcon.MouseDown += FloatingBoxForm_MouseDown;
                micIcon.MouseMove += FloatingBoxForm_MouseMove;
                micIcon.MouseUp += FloatingBoxForm_MouseUp;
            }
            
            if (speakerIcon != null)
            {
                speakerIcon.MouseDown += FloatingBoxForm_MouseDown;
                speakerIcon.MouseMove += FloatingBoxForm_MouseMove;
                speakerIcon.MouseUp += FloatingBoxForm_MouseUp;
            }
            
            if (micVerticalBar != null)
            {
                micVerticalBar.MouseDown += FloatingBoxForm_MouseDown;
                micVerticalBar.MouseMove += FloatingBoxForm_MouseMove;
                micVerticalBar.MouseUp += FloatingBoxForm_MouseUp;
            }
            
            if (speakerVerticalBar != null)
            {
                speakerVerticalBar.MouseDown += FloatingBoxForm_MouseDown;
                speakerVerticalBar.MouseMove += FloatingBoxForm_MouseMove;
                speakerVerticalBar.MouseUp += FloatingBoxForm_MouseUp;
            }
        }
        
        /// <summary>
        /// This is a value type, so assigning a scheme to currentColorScheme copies it. Later edits
        /// to the copy do not change darkColorScheme or lightColorScheme.
        /// </summary>
        public struct ColorScheme
        {
            public Color GradientStart;
            public Color GradientEnd;
            public Color ShadowColor;
            public Color FinishButtonBackground;
            public Color FinishButtonText;
            public Color PlayPauseButtonBorder;
            public Color PlayPauseButtonText;
            public Color FormBackground;
            public Color LorbetraLogo;
            public Color CustomAudioBars;
            public Color MicSpeakerIcons;
            public Color MicSpeakerTopColor;
            public Color MicSpeakerBottomColor;
            public Color PlayPauseButtonHover;
            public Color PlayPauseButtonTextHover;
            public Color FinishButtonHover;
            public Color FinishButtonTextHover;
        }
    }
}
