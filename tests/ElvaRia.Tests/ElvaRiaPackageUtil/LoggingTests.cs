using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using Xunit;

namespace ElvaRia.Tests.ElvaRiaPackageUtilTests
{
    // Each test uses its own logger type, so the per-type static state of LoggerManager stays apart.
    public abstract class TempLogger : LoggerBase
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "epu_log_" + Guid.NewGuid().ToString("N"));
        protected TempLogger(string name) { DirectoryPath = Path.Combine(Root, name) + Path.DirectorySeparatorChar; FilePrefix = name; }
    }
    public class LogA : TempLogger { public LogA() : base("A") { } }
    public class LogB : TempLogger { public LogB() : base("B") { } }
    public class LogC : TempLogger { public LogC() : base("C") { } }
    public class LogD : TempLogger { public LogD() : base("D") { strLogFileTimeStampFormat = "yyyyMMddHHmmss"; AddToTraceListener = true; } }
    public class LogE : TempLogger { public LogE() : base("E") { } }
    public class LogBad : LoggerBase { public LogBad() { DirectoryPath = "/proc/epu_no_such/"; FilePrefix = "x"; } }
    public class LogALog : LoggerManager<LogA> { static LogALog() { CategoryName = "CatA"; } }

    [Collection("ElvaRiaPackageUtil.Logging")]
    public class LoggingTests
    {
        [Fact]
        public void RecordLandsInStampedFileWithAllParts()
        {
            new LogALog();
            LoggerManager<LogA>.InitializeLogger();
            string path = LoggerManager<LogA>.Logger.LogFilePath;
            Assert.Equal(Path.Combine(TempLogger.Root, "A") + Path.DirectorySeparatorChar + "A" + DateTime.Now.ToString("yyyyMMdd") + ".log", path);
            LoggerManager<LogA>.RecordMessage(new InvalidOperationException("outer", new ArgumentException("inner")), "the message", "{TRACE-1}");
            string text = File.ReadAllText(path); // readable while the logger holds it open
            LoggerManager<LogA>.CloseLogger();
            foreach (string part in new[] { "CatA", "{TRACE-1}", "the message", "InvalidOperationException", "outer", "ArgumentException", "inner" })
                Assert.Contains(part, text);
        }

        [Fact]
        public void RecordBeforeInitializeIsLazyAndUnwritableDirectoryDoesNotThrow()
        {
            LoggerManager<LogB>.RecordMessage(null, "lazy", null);
            Assert.Contains("lazy", File.ReadAllText(LoggerManager<LogB>.Logger.LogFilePath));
            LoggerManager<LogB>.CloseLogger();
            LoggerManager<LogBad>.RecordMessage(new Exception("x"), "m", null);
        }

        [Fact]
        public void ClosedTypesStayApartUntilAssigned()
        {
            LoggerManager<LogC>.CategoryName = "CatC";
            LoggerManager<LogE>.CategoryName = "CatE";
            LoggerManager<LogC>.InitializeLogger();
            LoggerManager<LogE>.InitializeLogger();
            Assert.NotEqual(LoggerManager<LogC>.Logger.LogFilePath, LoggerManager<LogE>.Logger.LogFilePath);
            LoggerManager<LogE>.Logger = LoggerManager<LogC>.Logger;
            LoggerManager<LogE>.RecordMessage(null, "from E", null);
            LoggerManager<LogC>.RecordMessage(null, "from C", null);
            string text = File.ReadAllText(LoggerManager<LogC>.Logger.LogFilePath);
            LoggerManager<LogC>.CloseLogger();
            Assert.Contains("[CatE] [] from E", text);
            Assert.Contains("[CatC] [] from C", text);
        }

        [Fact]
        public void CloseLoggerLeavesTraceListenersAndReleasesFile()
        {
            LoggerManager<LogD>.InitializeLogger();
            string path = LoggerManager<LogD>.Logger.LogFilePath;
            Assert.Matches(@"D\d{14}\.log$", path);
            Trace.WriteLine("traced-before");
            LoggerManager<LogD>.CloseLogger();
            Trace.WriteLine("traced-after");
            Assert.Contains("traced-before", File.ReadAllText(path));
            Assert.DoesNotContain("traced-after", File.ReadAllText(path));
            File.Delete(path);
            Assert.False(File.Exists(path));
        }

        [Fact]
        public void LoggerBaseStaticWritesToLastSetUpLogger()
        {
            LoggerManager<LogA>.InitializeLogger();
            LogB.RecordMessage(new Exception("static-route"), "via base", "{T2}");
            Assert.Same(LoggerManager<LogA>.Logger, LoggerBase.Logger);
            string text = File.ReadAllText(LoggerManager<LogA>.Logger.LogFilePath);
            LoggerManager<LogA>.CloseLogger();
            Assert.Contains("static-route", text);
        }

        [Fact]
        public void CvEventArgsSurvivesBinaryFormatter()
        {
            var bf = new BinaryFormatter();
            var ms = new MemoryStream();
            bf.Serialize(ms, new CvEventArgs("hello", new InvalidOperationException("boom")));
            ms.Position = 0;
            var back = (CvEventArgs)bf.Deserialize(ms);
            Assert.Equal("hello", back.Message);
            Assert.IsType<InvalidOperationException>(back.Exception);
            Assert.Equal("boom", back.Exception.Message);
        }

        [Fact]
        public void CvControllerSignalWakesWaiterAndDisposeUnregisters()
        {
            var ctrl = new CvController();
            int calls = 0;
            var woke = new ManualResetEvent(false);
            ctrl.RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(ctrl.SignalHandle,
                (s, timedOut) => { if (!timedOut) { Interlocked.Increment(ref calls); woke.Set(); } }, null, 10000, false);
            ctrl.SignalHandle.Set();
            Assert.True(woke.WaitOne(30000));
            ctrl.Dispose();
            Assert.Null(ctrl.RegisteredWaitHandle);
            Thread.Sleep(200);
            Assert.Equal(1, calls);
        }
    }
}
