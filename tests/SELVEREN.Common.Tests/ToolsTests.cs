/*
 * Checks shared helpers one at a time: log forwarding to log4net, XML serialization, CSV export
 * and import, folder copying and hashing, a small HTTP client, a task broker and schedulers, and
 * power and network status. Several tests touch process-wide state, namely the static
 * ErrorLogger.Logger, the current directory and a fixed localhost port. Each test resets or
 * releases that state before returning. File-based tests borrow the fresh folder made by
 * TestDatabase.NewFile as scratch space.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using SELVEREN.Common.Csv;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Power;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;
using SELVEREN.Common.Web;
using Xunit;

namespace SELVEREN.Common.Tests
{
    public class ToolsTests
    {
        [Fact]
        public void ErrorsReachTheLog4NetLogger()
        {
            // MemoryAppender keeps every event in memory. BasicConfigurator attaches it to the
            // root logger, so the named logger below reaches it.
            var appender = new log4net.Appender.MemoryAppender();
            log4net.Config.BasicConfigurator.Configure(appender);
            ErrorLogger.Logger = new Log4NetLogger("tests");
            try
            {
                ErrorLogger.Error("it failed", new InvalidOperationException("why"));
                // {0} is filled with 7, so the rendered message checked below is "warned 7".
                ErrorLogger.WarnFormatted("warned {0}", 7);
                var events = appender.GetEvents();
                Assert.Contains(events, e => e.Level == log4net.Core.Level.Error && e.RenderedMessage == "it failed" && e.ExceptionObject is InvalidOperationException);
                Assert.Contains(events, e => e.Level == log4net.Core.Level.Warn && e.RenderedMessage == "warned 7");
            }
            finally
            {
                // Cleared in finally so that a failed assertion cannot leave later tests logging
                // through this appender.
                ErrorLogger.Logger = null;
            }
            // With no logger set, this call has to complete without throwing for the test to pass.
            ErrorLogger.Error("dropped while no logger is set");
        }

        [Fact]
        public void XmlSerializerRoundTripsThroughFileAndString()
        {
            var file = Path.Combine(Path.GetDirectoryName(TestDatabase.NewFile()), "version.xml");
            var info = new ProjectVersionInfo { ProjectVersion = new SchemaVersion(1, 6), ProvisionedVersion = new SchemaVersion(1, 3) };
            var serializer = new XmlSerializer<ProjectVersionInfo>();

            info.Serialize(serializer, file);
            // Each round trip is judged by Assert.Equal on the whole object, first through a file
            // and then through an in-memory string.
            Assert.Equal(info, serializer.Deserialize(file));

            var writer = new StringWriter();
            serializer.Serialize(writer, info);
            Assert.Contains("projectversioninfo", writer.ToString());
            Assert.Equal(info, serializer.Deserialize(new StringReader(writer.ToString())));
        }

        [Fact]
        public void CsvExportImportsBackAndReportsAMalformedLine()
        {
            var payload = new CsvPayload(new List<string> { "Name", "Notes" });
            payload.AddData(new List<string> { "Valve", "says \"open\", then shut" });
            payload.AddData(new List<string> { "Pipe", "plain" });
            var stream = new MemoryStream();
            var writer = new StreamWriter(stream);
            // The second data field holds both quotes and the separator, so it has to be quoted
            // and escaped for the import to split it back into the same two fields.
            new CsvExporter(writer, ",").ExportCsvPayload(payload);
            // StreamWriter buffers, so it is flushed before the MemoryStream's bytes are read.
            writer.Flush();

            var text = Encoding.UTF8.GetString(stream.ToArray()).TrimEnd() + "\r\nBroken,\"never closed\r\nLast,row\r\n";
            var extraction = new CsvImporter(new StreamReader(new MemoryStream(Encoding.UTF8.GetBytes(text))), ",").ExtractCsvPayload();

            Assert.Equal(new[] { "Name", "Notes" }, extraction.CsvPayload.Header);
            Assert.Equal(new[] { "Valve", "says \"open\", then shut" }, extraction.CsvPayload.Data[0]);
            Assert.Equal(new[] { "Pipe", "plain" }, extraction.CsvPayload.Data[1]);
            // Last,row as Data[2] shows that the broken line is dropped without swallowing the
            // line after it.
            Assert.Equal(new[] { "Last", "row" }, extraction.CsvPayload.Data[2]);
            var error = Assert.Single(extraction.ParseErrors);
            Assert.Equal(new[] { 4 }, error.LineNumbers);
        }

        [Fact]
        public void CsvFieldsWithLineBreaksRoundTrip()
        {
            var payload = new CsvPayload(new List<string> { "Notes", "Name", "Remark" });
            // Line breaks sit in the first and last fields, so one record spans several physical
            // lines and must be joined back with no parse error.
            payload.AddData(new List<string> { "first" + Environment.NewLine + "second", "Valve", "up" + Environment.NewLine + "down" });
            payload.AddData(new List<string> { "plain", "Pipe", "none" });
            var stream = new MemoryStream();
            var writer = new StreamWriter(stream);
            new CsvExporter(writer, ",").ExportCsvPayload(payload);

            // The same stream is rewound and read as exported, with nothing appended.
            stream.Position = 0;
            var extraction = new CsvImporter(new StreamReader(stream), ",").ExtractCsvPayload();
            Assert.Equal(payload.Data, extraction.CsvPayload.Data);
            Assert.Empty(extraction.ParseErrors);
        }

        [Fact]
        public void CsvWithAPipeSeparatorOrABareLineBreakKeepsItsFields()
        {
            var bytes = Encoding.UTF8.GetBytes("Name|Notes\r\nValve|open\r\n");
            var extraction = new CsvImporter(new StreamReader(new MemoryStream(bytes)), "|").ExtractCsvPayload();
            Assert.Equal(new[] { "Name", "Notes" }, extraction.CsvPayload.Header);
            Assert.Equal(new[] { "Valve", "open" }, extraction.CsvPayload.Data[0]);

            // A lone line feed or carriage return also gets the field quoted, not just a full line
            // break.
            Assert.Equal("\"up\ndown\"", CsvExporter.GetCleanCsvField("up\ndown", ","));
            Assert.Equal("\"up\rdown\"", CsvExporter.GetCleanCsvField("up\rdown", ","));
        }

        [Fact]
        public void FolderCopyFromARelativeNameAndPatternSearchReachDeeperFolders()
        {
            var root = Path.GetDirectoryName(TestDatabase.NewFile());
            DirectoryEx.Default.CreateDirectory(Path.Combine(root, "data", "metadata"), true);
            FileEx.Default.AppendAllText(Path.Combine(root, "data", "metadata", "data.txt"), "kept");
            // The match sits one level down under data, so the search with true as its last
            // argument goes into subfolders, and only metadata matches meta*.
            Assert.Equal(new[] { Path.Combine(root, "data", "metadata") }, DirectoryEx.Default.GetDirectories(root, "meta*", true));

            var current = Environment.CurrentDirectory;
            try
            {
                // The relative names are resolved against the current directory. That directory is
                // process-wide, so finally restores it whatever happens.
                Environment.CurrentDirectory = root;
                DirectoryEx.Default.CopyDirectory("data", "copy");
            }
            finally
            {
                Environment.CurrentDirectory = current;
            }
            Assert.Equal("kept", File.ReadAllText(Path.Combine(root, "copy", "metadata", "data.txt")));
        }

        [Fact]
        public void FolderCopyAndFileHelpersKeepContentsAndHashes()
        {
            var root = Path.GetDirectoryName(TestDatabase.NewFile());
            var source = Path.Combine(root, "source");
            DirectoryEx.Default.CreateDirectory(Path.Combine(source, "a", "b"), true);
            FileEx.Default.AppendAllText(Path.Combine(source, "a", "b", "one.txt"), "one");
            // The second append extends the file to one+two, and Touch leaves an empty file. The
            // copy has to keep both.
            FileEx.Default.AppendAllText(Path.Combine(source, "a", "b", "one.txt"), "+two");
            FileEx.Default.Touch(Path.Combine(source, "empty.txt"));

            var copy = Path.Combine(root, "copy");
            DirectoryEx.Default.CopyDirectory(source, copy);

            Assert.Equal("one+two", FileSystem.Default.File.ReadAllText(Path.Combine(copy, "a", "b", "one.txt")));
            Assert.True(FileSystem.Default.File.Exists(Path.Combine(copy, "empty.txt")));
            var integrity = new FileIntegrity(FileEx.Default, DirectoryEx.Default);
            // Equal contents give equal hashes, and the single changed file below is enough to
            // make them differ.
            Assert.Equal(integrity.GetDirectoryHash(source, true), integrity.GetDirectoryHash(copy, true));
            FileEx.Default.AppendAllText(Path.Combine(copy, "empty.txt"), "changed");
            Assert.NotEqual(integrity.GetDirectoryHash(source, true), integrity.GetDirectoryHash(copy, true));
            // Copying without the last argument leaves an existing target file alone, so "changed"
            // survives. Passing true overwrites it, and the hashes match again.
            DirectoryEx.Default.CopyDirectory(source, copy);
            Assert.Equal("changed", FileEx.Default.ReadAllText(Path.Combine(copy, "empty.txt")));
            DirectoryEx.Default.CopyDirectory(source, copy, true);
            Assert.Equal(integrity.GetDirectoryHash(source, true), integrity.GetDirectoryHash(copy, true));
        }

        [Fact]
        public void HttpClientChecksAvailabilityAndPosts()
        {
            var port = 8645;
            var received = string.Empty;
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add("http://localhost:" + port + "/");
                listener.Start();
                // Answers exactly three requests, one per call below and in order: /up, /down,
                // /post. /down gets 503. Any other path has its body stored in received and is
                // answered with "answer to" plus the HTTP method.
                var thread = new Thread(() =>
                {
                    for (var i = 0; i < 3; i++)
                    {
                        var context = listener.GetContext();
                        using (var response = context.Response)
                        {
                            if (context.Request.Url.AbsolutePath == "/down")
                            {
                                response.StatusCode = 503;
                                // continue still leaves the using block, so the response is
                                // disposed and the 503 goes out with an empty body.
                                continue;
                            }
                            received = new StreamReader(context.Request.InputStream).ReadToEnd();
                            var body = Encoding.UTF8.GetBytes("answer to " + context.Request.HttpMethod);
                            response.OutputStream.Write(body, 0, body.Length);
                        }
                    }
                });
                thread.Start();

                var http = new HttpServer();
                Assert.True(http.IsAvailable(new Uri("http://localhost:" + port + "/up")));
                Assert.False(http.IsAvailable(new Uri("http://localhost:" + port + "/down")));
                // The form body is posted with a 5000 ms timeout, and the response text comes back
                // as the result.
                Assert.Equal("answer to POST", http.PostData(new Uri("http://localhost:" + port + "/post"), Encoding.UTF8.GetBytes("a=1&b=2"), 5000, "application/x-www-form-urlencoded"));
                // The server sets received before writing its reply, and PostData returns only
                // after that reply, so the value is in place here.
                Assert.Equal("a=1&b=2", received);
                thread.Join(5000);
            }
            // Once the listener is disposed nothing answers on the port, so the same check reports
            // unavailable.
            Assert.False(new HttpServer().IsAvailable(new Uri("http://localhost:" + port + "/")));
        }

        [Fact]
        public void TaskBrokerRunsWorkOnItsOwnThreadAndReportsFailures()
        {
            using (var scheduler = new DedicatedTaskScheduler())
            {
                var broker = new TaskBroker(scheduler);
                var caller = Thread.CurrentThread.ManagedThreadId;
                // RunTask blocks and hands back the delegate's result, here the id of the thread
                // that ran it.
                var worker = broker.RunTask(() => Thread.CurrentThread.ManagedThreadId);
                Assert.NotEqual(caller, worker);
                // A RunTask issued from inside a running task runs on that same worker thread and
                // completes, returning the inner id unchanged.
                Assert.Equal(worker, broker.RunTask(() => broker.RunTask(() => Thread.CurrentThread.ManagedThreadId)));

                // A failure inside the delegate reaches the caller as an AggregateException
                // wrapping the original IOException.
                var error = Assert.Throws<AggregateException>(() => broker.RunTask(() => { throw new IOException("device gone"); }));
                Assert.IsType<IOException>(error.InnerException);
            }

            var ran = false;
            var task = Task.Factory.StartNew(() => ran = true);
            // A finished task disposes itself, so Wait may meet a disposed task: poll instead.
            Assert.True(SpinWait.SpinUntil(() => task.IsCompleted, 5000));
            Assert.True(ran);

            var token = new SELVEREN.Common.Tasks.CancellationToken();
            token.Cancel();
            // The token is cancelled before the task exists, so within the 200 ms wait the task
            // has to reach Canceled without running. ran staying true shows the action never ran.
            var cancelled = new Task(() => ran = false, token);
            cancelled.Start(new DedicatedTaskScheduler());
            Thread.Sleep(200);
            Assert.Equal(TaskStatus.Canceled, cancelled.Status);
            Assert.True(ran);
        }

        [Fact]
        public void PowerStateIsReadAndNotificationsStartAndStop()
        {
            // The test expects this machine to report power on, both directly and through an
            // enabled notifier.
            Assert.Equal(PowerState.On, PowerManagement.GetCurrentPowerState());
            var notifier = new PowerNotifier();
            notifier.Enable();
            Assert.Equal(PowerState.On, notifier.CurrentPowerState);
            notifier.Disable();
            // ConnectionStatus has to agree with the platform's own network availability check.
            Assert.Equal(System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable(), ConnectionStatus.InternetConnectionActive);
        }
    }
}
