/*
 * Runs an external program with a hidden window and redirected output, blocks until it exits or a
 * timeout passes, and returns its exit code with the captured standard output and error. Output
 * and exit are tracked by three TaskCompletionSource objects fed from process events. A
 * cancellation token registered for the timeout cancels the exit source and kills the process.
 * Once the exit is known, the method waits briefly for both output streams to end, then builds the
 * result and logs it, with more detail on failure when asked.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using NLog;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class ProcessHelper
    {
        /// <summary>
        /// The timeout is in milliseconds, 120000 by default; zero or a negative value creates no
        /// token, so the wait has no limit. Returns null when Start reports that no process was
        /// started, and throws TimeoutException when the limit passes.
        /// </summary>
        public static ExecResult ExecProcess(Logger logger, string command, string arguments = "", int timeout = 2 * 60 * 1000, bool logDetail = false, bool elevated = true)
        {
            if (string.IsNullOrWhiteSpace(command))
            {
                throw new ArgumentNullException(nameof(command));
            }

            logger?.Log(logDetail ? LogLevel.Info : LogLevel.Debug, $"Executing {command} {arguments}");
            using (var proc = new Process())
            {
                proc.StartInfo = new ProcessStartInfo
                {
                    FileName = command,
                    Arguments = arguments,
                    UseShellExecute = false,
                    Verb = elevated ? "runas" : null,
                    WindowStyle = ProcessWindowStyle.Hidden,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true,
                };

                // used to obtain all output asynchronously
                var stdOutputDone = new TaskCompletionSource<StringBuilder>();
                var stdOutput = new StringBuilder();
                proc.OutputDataReceived += (a, e) =>
                {
                    if (stdOutputDone.Task.IsCompleted)
                    {
                        return;
                    }
                    // A null Data line marks the end of the stream; completing the source here
                    // lets the later wait know all standard output has arrived, and the
                    // IsCompleted check drops any event after that.
                    if (e.Data == null)
                    {
                        stdOutputDone.SetResult(stdOutput);
                    }
                    else
                    {
                        stdOutput.AppendLine(e.Data);
                    }
                };
                var stdErrorDone = new TaskCompletionSource<StringBuilder>();
                var stdError = new StringBuilder();
                proc.ErrorDataReceived += (a, e) =>
                {
                    if (stdErrorDone.Task.IsCompleted)
                    {
                        return;
                    }
                    if (e.Data == null)
                    {
                        stdErrorDone.SetResult(stdError);
                    }
                    else
                    {
                        stdError.AppendLine(e.Data);
                    }
                };

                var processDone = new TaskCompletionSource<int>();
                proc.EnableRaisingEvents = true;
                // TrySetResult is used because the timeout callback may already have cancelled
                // this source, and a second plain Set would throw.
                proc.Exited += (a, e) =>
                {
                    // signal process done whether or not we've handle output
                    processDone.TrySetResult(proc.ExitCode);
                };

                // this token will cancel if process exceeds specified timeout
                using (var stopTokenSource = timeout > 0 ? new CancellationTokenSource(timeout) : null)
                {
                    var stopTokenReg = stopTokenSource?.Token.Register(() =>
                    {
                        // Cancelling the exit source first makes the pending wait fail with
                        // TaskCanceledException even if the kill itself fails.
                        processDone.TrySetCanceled();
                        try
                        {
                            if (!proc.HasExited)
                            {
                                proc.Kill();
                            }
                        }
                        catch (InvalidOperationException) { } // proc.HasExited throws if we get here after Dispose
                    });

                    try
                    {
                        if (!proc.Start())
                        {
                            processDone.TrySetException(new Exception($"Unable to start process {command}"));
                            return null;
                        }

                        // Asynchronous line reads start only after Start succeeds, since they need
                        // a running process.
                        proc.BeginOutputReadLine();
                        proc.BeginErrorReadLine();

                        try
                        {
                            Task.WaitAll(processDone.Task);
                        }
                        catch (AggregateException e) when (e.InnerException is TaskCanceledException)
                        {
                            // A cancelled exit source surfaces from WaitAll as an
                            // AggregateException with an inner TaskCanceledException, which is
                            // turned into a timeout error naming the command and limit.
                            throw new TimeoutException($"Process executing \"{command}\" exceeded timeout limit of {timeout} milliseconds");
                        }
                    }
                    finally
                    {
                        stopTokenReg?.Dispose();
                    }
                }

                // The Exited event can fire before the last output lines are delivered, so both
                // streams get up to one more second to report their end; whatever was gathered by
                // then is used.
                Task.WaitAll(new Task<StringBuilder>[] { stdErrorDone.Task, stdOutputDone.Task }, 1000);

                var execResult = new ExecResult
                {
                    ExitCode = proc.ExitCode,
                    StandardError = stdError.ToString(),
                    StandardOutput = stdOutput.ToString()
                };

                // The message is built inside a lambda so the string work runs only when Debug
                // logging is enabled; standard output is added only for a nonzero exit, standard
                // error whenever it has text.
                logger?.Debug(() =>
                {
                    var msg = new StringBuilder();
                    msg.AppendLine($"ExecProcess \"{command} {arguments}\" exited {execResult.ExitCode}");
                    if (execResult.ExitCode != 0 && !string.IsNullOrWhiteSpace(execResult.StandardOutput))
                    {
                        msg.AppendLine("   StandardOutput: " + execResult.StandardOutput);
                    }
                    if (!string.IsNullOrWhiteSpace(execResult.StandardError))
                    {
                        msg.AppendLine("   StandardError: " + execResult.StandardError);
                    }
                    return msg.ToString();
                });

                if (logDetail && proc.ExitCode != 0)
                {
                    // Only the last line is logged: an error text of the lines "warn" and "fatal:
                    // x" plus a trailing newline trims and splits to give "fatal: x"; if standard
                    // error is blank, the last line of standard output is used instead.
                    string errToLog = execResult.StandardError.Trim().Split('\n').Last().Trim();
                    if (string.IsNullOrWhiteSpace(errToLog))
                    {
                        errToLog = execResult.StandardOutput?.Trim().Split('\n').Last().Trim();
                    }
                    logger?.Error($"Failed running \"{command} {arguments}\": {errToLog} (exit code {execResult.ExitCode})");
                }

                return execResult;
            }
        }
    }
}
