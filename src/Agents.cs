/*
 * Gives the agent list and the open agent tabs their view-side shape. AgentRow wraps one
 * SavedAgent with whether it is the default, and derives from it the badge visibility, the
 * localized badge text and an optional second line. AgentTab bundles one session with its web
 * view, pane, selector button, status dot and label. It also holds public mutable state that is
 * set from outside the class.
 */
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Shapes;

namespace Lorbetra;

/// <summary>An agent Lorbetra talks to.</summary>
/// <param name="agent">The stored agent.</param>
/// <param name="isDefault">Whether it is the one the window opens on.</param>
public sealed class AgentRow(SavedAgent agent, bool isDefault)
{
    public SavedAgent Agent { get; } = agent;
    public bool IsDefault { get; } = isDefault;

    public Visibility DefaultBadge => IsDefault ? Visibility.Visible : Visibility.Collapsed;
    public string DefaultText => Strings.T("DEFAULT", "PAR DÉFAUT");
    /// <summary>
    /// Only shown next to a nine-digit id, because when the id is empty PrettyId already falls back
    /// to the direct address and the row would repeat it.
    /// </summary>
    public string Secondary => Agent.HasConnectionId && Agent.DirectUrl.Length > 0 ? Agent.DirectUrl : "";
    public Visibility SecondaryVisible => Secondary.Length > 0 ? Visibility.Visible : Visibility.Collapsed;
}

/// <summary>One open agent: its session, its web view and the tab that selects it.</summary>
public sealed class AgentTab
{
    public readonly AgentSession Session;
    public readonly Microsoft.Web.WebView2.Wpf.WebView2 Web;
    public readonly Grid Pane;
    public readonly ToggleButton Button;
    public readonly Ellipse Dot;
    public readonly TextBlock Label;

    public Lorbetra.Shell.TunnelIntercept Intercept;
    public Lorbetra.Shell.CookieJar Jar;
    public string ShellScriptId;
    public bool Attached;
    public bool WebReady;
    public bool PageReady;
    public bool Delivering;
    public readonly List<Lorbetra.Shell.ShareInbox.Share> PendingShares = new();

    public AgentTab(AgentSession session, Microsoft.Web.WebView2.Wpf.WebView2 web, Grid pane, ToggleButton button, Ellipse dot, TextBlock label)
    {
        Session = session;
        Web = web;
        Pane = pane;
        Button = button;
        Dot = dot;
        Label = label;
    }
}
