/*
 * Puts an icon in the notification area whose context menu items and double-click call the actions
 * the caller supplies. Update sets the listen item's check mark and the hover text from
 * AppSettings.WakePhrase and WakeWord.Current, reading them fresh on each call. The constructor
 * runs Update once, and callers run it again after either value changes. Dispose hides the icon
 * and then releases it.
 */
namespace Lorbetra.Shell;

using System;
using System.Drawing;
using System.Windows.Forms;
using Lorbetra.Voice;

/// <summary>
/// The Lorbetra icon in the notification area (system tray) — the window's other
/// home. Double-click, or "Open", gets it back.
///
/// Its hover tip names the wake phrase's state, or the summon chord.
/// </summary>
public sealed class TrayIcon : IDisposable
{
    readonly NotifyIcon _icon;
    readonly ToolStripMenuItem _listen;
    readonly Action<bool> _setListening;

    public TrayIcon(
        Action open, Action ask, Action<bool> setListening, Action quit,
        Action? talk = null)
    {
        _setListening = setListening;

        var menu = new ContextMenuStrip();

        // The talk item is always built but is added to the menu only when a talk action is given.
        var talkItem = new ToolStripMenuItem(Strings.T("Talk to Lorbetra…", "Parler à Lorbetra…"));
        talkItem.Click += (_, _) => talk?.Invoke();

        var openItem = new ToolStripMenuItem(Strings.T("Open Lorbetra", "Ouvrir Lorbetra"));
        openItem.Click += (_, _) => open();

        var askItem = new ToolStripMenuItem(Strings.T("Ask Lorbetra…", "Demander à Lorbetra…") + "   Ctrl+Alt+M");
        askItem.Click += (_, _) => ask();

        // CheckOnClick toggles Checked before Click fires, so _setListening receives the newly
        // chosen state.
        _listen = new ToolStripMenuItem(Strings.T("Listen for \"Hey Lorbetra\"", "Écouter « Hey Lorbetra »"))
        {
            CheckOnClick = true,
        };
        _listen.Click += (_, _) => _setListening(_listen.Checked);

        var quitItem = new ToolStripMenuItem(Strings.T("Quit Lorbetra", "Quitter Lorbetra"));
        quitItem.Click += (_, _) => quit();

        // Menu order: Open, Ask, optional Talk, Listen, a separator, Quit.
        menu.Items.Add(openItem);
        menu.Items.Add(askItem);
        if (talk != null) menu.Items.Add(talkItem);
        menu.Items.Add(_listen);
        menu.Items.Add(new ToolStripSeparator());
        menu.Items.Add(quitItem);

        _icon = new NotifyIcon
        {
            Icon = LoadIcon(),
            Text = "Lorbetra",
            ContextMenuStrip = menu,
            Visible = true,
        };
        _icon.DoubleClick += (_, _) => open();
        Update();
    }

    /// <summary>The wake phrase's own state, kept honest.</summary>
    public void Update()
    {
        // The check mark follows the stored setting rather than the last click, so a click that
        // does not change the setting is undone on the next Update.
        _listen.Checked = AppSettings.WakePhrase;
        // Any status not listed here, including an unset one, shows the hotkey hint instead.
        var reason = WakeWord.Current switch
        {
            WakeWord.Status.Listening => Strings.T("listening for \"Hey Lorbetra\"", "à l'écoute de « Hey Lorbetra »"),
            WakeWord.Status.Paused => Strings.T("\"Hey Lorbetra\" paused", "« Hey Lorbetra » en pause"),
            WakeWord.Status.NoMicrophone => Strings.T("no microphone", "pas de micro"),
            WakeWord.Status.NoRecognizer => Strings.T("no speech recognizer", "pas de reconnaissance vocale"),
            _ => Strings.T("Ctrl+Alt+M to ask", "Ctrl+Alt+M pour demander"),
        };

        // NotifyIcon.Text has a fixed length limit and throws past it — a hover
        // tip, never a reason to come down.
        var tip = "Lorbetra — " + reason;
        // Example: a 70-character tip keeps only its first 63 characters.
        _icon.Text = tip.Length > 63 ? tip[..63] : tip;
    }

    public void Tip(string title, string text)
    {
        // The 4000 ms is the balloon's timeout request; a display failure is ignored.
        try { _icon.ShowBalloonTip(4000, title, text, ToolTipIcon.None); }
        catch { }
    }

    static Icon LoadIcon()
    {
        // The icon the title bar and the window icon use, so all three agree.
        // The WPF resource is the primary path; if it is somehow absent, the
        // exe's own embedded icon still puts the mark in the tray.
        try
        {
            // The resource stream is disposed when this try block exits.
            using var s = System.Windows.Application
                .GetResourceStream(new Uri("pack://application:,,,/Assets/lorbetra.ico"))?.Stream;
            if (s != null) return new Icon(s);
        }
        catch (Exception e) { Log.Info("tray icon: " + e.Message); }

        try
        {
            var exe = Environment.ProcessPath;
            if (exe != null && System.IO.File.Exists(exe))
                return Icon.ExtractAssociatedIcon(exe)!;
        }
        catch { }

        // Last fallback, a stock system icon, so the constructor still gets an icon.
        return SystemIcons.Application;
    }

    public void Dispose()
    {
        // Hidden before disposal so that the icon leaves the notification area.
        _icon.Visible = false;
        _icon.Dispose();
    }
}
