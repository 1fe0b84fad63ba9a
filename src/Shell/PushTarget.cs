namespace Lorbetra.Shell;

/// <summary>Where a push's background work belongs. AgentId is the page's own
/// URL segment, NumericId the server's numeric id for the account (empty when
/// unknown), and Path the path the push concerns.</summary>
public sealed record PushTarget(string AgentId, string NumericId, string Path);
