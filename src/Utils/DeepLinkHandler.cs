using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Serilog;

namespace Lorbetra.Utils;

/// <summary>
/// Handles deep links for the Lorbetra application using the lorbetra:// protocol.
/// Supports named pipe communication for single instance enforcement and deep link processing.
/// </summary>
public class DeepLinkHandler
{
    public const string PROTOCOL_SCHEME = "lorbetra";
    public const string PIPE_NAME = "LorbetraDeepLinkPipe";
    
    private readonly Action<string, Dictionary<string, string>> _onDeepLinkReceived;
    private CancellationTokenSource? _pipeServerCts;
    private Task? _pipeServerTask;
    
    /// <summary>
    /// Initializes a new instance of the DeepLinkHandler class.
    /// </summary>
    /// <param name="onDeepLinkReceived">Callback to invoke when a deep link is received</param>
    public DeepLinkHandler(Action<string, Dictionary<string, string>> onDeepLinkReceived)
    {
        _onDeepLinkReceived = onDeepLinkReceived ?? throw new ArgumentNullException(nameof(onDeepLinkReceived));
    }
    
    /// <summary>
    /// Starts the named pipe server to listen for deep links from other instances.
    /// </summary>
    public void StartPipeServer()
    {
        _pipeServerCts = new CancellationTokenSource();
        // Calling this twice without stopping replaces the token source, leaving the first server
        // loop running with no way to cancel it.
        _pipeServerTask = Task.Run(() => RunPipeServerAsync(_pipeServerCts.Token));
        Log.Information("Deep link pipe server started");
    }
    
    /// <summary>
    /// Stops the named pipe server.
    /// </summary>
    public void StopPipeServer()
    {
        try
        {
            _pipeServerCts?.Cancel();
            // Waits at most two seconds; if the server task is still running after that, the
            // references are dropped anyway.
            _pipeServerTask?.Wait(TimeSpan.FromSeconds(2));
        }
        catch (Exception ex)
        {
            Log.Warning("Error stopping pipe server: " + ex.Message);
        }
        finally
        {
            _pipeServerCts?.Dispose();
            _pipeServerCts = null;
            _pipeServerTask = null;
        }
    }
    
    /// <summary>
    /// Runs the named pipe server to receive deep links from other instances.
    /// </summary>
    private async Task RunPipeServerAsync(CancellationToken cancellationToken)
    {
        while (!cancellationToken.IsCancellationRequested)
        {
            try
            {
                // A fresh server instance is created for every connection, so exactly one link is
                // read per client and the pipe is disposed before listening again.
                using (var pipeServer = new NamedPipeServerStream(
                    PIPE_NAME,
                    PipeDirection.In,
                    NamedPipeServerStream.MaxAllowedServerInstances,
                    PipeTransmissionMode.Message,
                    PipeOptions.Asynchronous))
                {
                    // Blocks until a second launch connects; cancellation surfaces as
                    // OperationCanceledException, which ends the loop below rather than being
                    // logged as an error.
                    await pipeServer.WaitForConnectionAsync(cancellationToken);
                    
                    using (var reader = new StreamReader(pipeServer))
                    {
                        // Only the first line is read, matching the single WriteLine on the client
                        // side; anything after it is discarded.
                        var deepLinkUrl = await reader.ReadLineAsync();
                        if (!string.IsNullOrEmpty(deepLinkUrl))
                        {
                            Log.Information("Received deep link via pipe: " + deepLinkUrl);
                            // Runs on the pipe thread, not the UI thread, so the callback must
                            // marshal to the UI itself if it touches controls.
                            ProcessDeepLink(deepLinkUrl);
                        }
                    }
                }
            }
            catch (OperationCanceledException)
            {
                break;
            }
            catch (Exception ex)
            {
                Log.Error("Error in pipe server: " + ex.Message);
                // The delay also takes the token, so a stop request during the back-off throws and
                // is caught by the outer loop's cancellation check only on the next pass.
                await Task.Delay(1000, cancellationToken); // Wait before retrying
            }
        }
    }
    
    /// <summary>
    /// Sends a deep link URL to the running instance via named pipe.
    /// </summary>
    /// <param name="deepLinkUrl">The deep link URL to send</param>
    /// <returns>True if sent successfully, false otherwise</returns>
    public static bool SendDeepLinkToRunningInstance(string deepLinkUrl)
    {
        try
        {
            using (var pipeClient = new NamedPipeClientStream(".", PIPE_NAME, PipeDirection.Out))
            {
                // Throws TimeoutException if no instance is listening within 3000 ms, which is
                // reported as false so the caller can start normally instead.
                pipeClient.Connect(3000); // 3 second timeout
                
                using (var writer = new StreamWriter(pipeClient))
                {
                    // Without AutoFlush the line could sit in the writer buffer and never reach
                    // the server before the client is disposed.
                    writer.AutoFlush = true;
                    writer.WriteLine(deepLinkUrl);
                    Log.Information("Deep link sent to running instance: " + deepLinkUrl);
                    return true;
                }
            }
        }
        catch (Exception ex)
        {
            Log.Error("Failed to send deep link to running instance: " + ex.Message);
            return false;
        }
    }
    
    /// <summary>
    /// Processes a deep link URL and invokes the callback.
    /// </summary>
    /// <param name="deepLinkUrl">The deep link URL to process</param>
    public void ProcessDeepLink(string deepLinkUrl)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(deepLinkUrl))
            {
                Log.Warning("Empty deep link URL received");
                return;
            }
            
            var parsed = ParseDeepLink(deepLinkUrl);
            if (parsed != null)
            {
                var (action, parameters) = parsed.Value;
                Log.Information($"Processing deep link - Action: {action}, Parameters: {string.Join(", ", parameters.Select(kv => $"{kv.Key}={kv.Value}"))}");
                // Parameter keys compare case-insensitively and values are already URL-decoded;
                // repeated keys arrive as one comma-joined value from ParseQueryString.
                _onDeepLinkReceived?.Invoke(action, parameters);
            }
        }
        catch (Exception ex)
        {
            Log.Error($"Error processing deep link '{deepLinkUrl}': " + ex.Message);
        }
    }
    
    /// <summary>
    /// Parses a deep link URL into action and parameters.
    /// </summary>
    /// <param name="deepLinkUrl">The deep link URL to parse</param>
    /// <returns>A tuple containing the action and parameters, or null if parsing fails</returns>
    public static (string Action, Dictionary<string, string> Parameters)? ParseDeepLink(string deepLinkUrl)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(deepLinkUrl))
                return null;
                
            var url = deepLinkUrl.Trim();
            
            // Validate scheme
            if (!url.StartsWith(PROTOCOL_SCHEME + "://", StringComparison.OrdinalIgnoreCase))
            {
                Log.Warning($"Invalid deep link protocol: {url}");
                return null;
            }
            
            // Parse the URI
            var uri = new Uri(url);
            
            // Extract action (host part)
            var action = uri.Host.ToLowerInvariant();
            if (string.IsNullOrEmpty(action))
            {
                Log.Warning($"No action found in deep link: {url}");
                return null;
            }
            
            // Parse query parameters
            var parameters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (!string.IsNullOrEmpty(uri.Query))
            {
                var queryString = HttpUtility.ParseQueryString(uri.Query.TrimStart('?'));
                // Query parts without '=' come back under a null key and are skipped.
                foreach (string key in queryString.AllKeys)
                {
                    if (!string.IsNullOrEmpty(key))
                    {
                        parameters[key] = queryString[key] ?? string.Empty;
                    }
                }
            }
            
            return (action, parameters);
        }
        catch (Exception ex)
        {
            Log.Error($"Failed to parse deep link '{deepLinkUrl}': " + ex.Message);
            return null;
        }
    }
    
    /// <summary>
    /// Gets the deep link URL from command line arguments.
    /// </summary>
    /// <param name="args">Command line arguments</param>
    /// <returns>The deep link URL if found, null otherwise</returns>
    public static string? GetDeepLinkFromArgs(string[] args)
    {
        if (args == null || args.Length == 0)
            return null;
            
        foreach (var arg in args)
        {
            // Returns the first matching argument only; the check is case-insensitive, like the
            // one in ParseDeepLink.
            if (arg.StartsWith(PROTOCOL_SCHEME + "://", StringComparison.OrdinalIgnoreCase))
            {
                return arg;
            }
        }
        
        return null;
    }
    
    /// <summary>
    /// Registers the lorbetra:// protocol handler in the Windows registry.
    /// </summary>
    /// <param name="executablePath">Path to the Lorbetra executable</param>
    /// <returns>True if registration was successful, false otherwise</returns>
    public static bool RegisterProtocolHandler(string executablePath)
    {
        try
        {
            // Written under the current user's Classes hive, so no elevation is needed and the
            // handler applies only to this user.
            using var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Classes\lorbetra");
            if (key is null)
            {
                Log.Error("Failed to create protocol registry key");
                return false;
            }
                
            key.SetValue("", "URL:lorbetra Protocol");
            // The empty "URL Protocol" value is what marks the key as a URL scheme for the shell.
            key.SetValue("URL Protocol", "");
            
            // Default icon
            using (var iconKey = key.CreateSubKey("DefaultIcon"))
            {
                iconKey?.SetValue("", $"\"{executablePath}\",0");
            }
            
            // Default command
            using (var commandKey = key.CreateSubKey(@"shell\open\command"))
            {
                // The shell substitutes the clicked link for %1, so it arrives as a command-line
                // argument read by GetDeepLinkFromArgs.
                commandKey?.SetValue("", $"\"{executablePath}\" \"%1\"");
            }
            
            key.Close();
            Log.Information("Successfully registered lorbetra:// protocol handler");
            return true;
        }
        catch (Exception ex)
        {
            Log.Error("Failed to register protocol handler: " + ex.Message);
            return false;
        }
    }
    
    /// <summary>
    /// Checks if the lorbetra:// protocol handler is registered.
    /// </summary>
    /// <returns>True if registered, false otherwise</returns>
    public static bool IsProtocolHandlerRegistered()
    {
        try
        {
            using var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Classes\lorbetra");
            // Only the key's existence is checked, not whether its command still points at the
            // current executable.
            return key != null;
        }
        catch
        {
            return false;
        }
    }
}
