/*
 * Checks TibboPort's module listing, IP read and module setup against a TibboModule that answers
 * for the modules given to it. Each Run attaches new handlers that append one line per event to
 * Log and set Done on Completed. A test then compares the whole event sequence after Wait.
 */
using System.Collections.Generic;
using System.Net;
using System.Threading;
using CommLibrary;
using Stubs;
using Xunit;

public class TibboPortTests
{
    /// <summary>
    /// A TibboPort pointed at 127.0.0.1 whose events are written to Log, in order.
    /// </summary>
    private class Run
    {
        public readonly GenericComm.TibboPort Port = new GenericComm.TibboPort { BroadcastAddress = IPAddress.Loopback };
        public readonly List<string> Log = new List<string>();
        public readonly ManualResetEvent Done = new ManualResetEvent(false);

        public Run()
        {
            Port.StartScanning += (s, e) => Add("start");
            Port.NewPort += (s, e) => Add("port " + e.MAC + " " + e.Owner + " " + e.Device);
            Port.NewPortNumber += (s, e) => Add("number " + e.MAC + " " + e.Port);
            Port.NewIP += (s, e) => Add("ip " + e.MAC + " " + e.IP);
            Port.WrongData += (s, e) => Add("wrong " + e.MAC + " " + e.Descr);
            // Scanning is logged at Completed: True after a full list, and False after StopList or
            // a single-module operation.
            Port.Completed += (s, e) => { Add("completed " + Port.Scanning); Done.Set(); };
        }

        private void Add(string line)
        {
            // Log is locked on each add, so handlers append one line at a time whatever thread
            // raises them.
            lock (Log) Log.Add(line);
        }

        public List<string> Wait()
        {
            // At most twenty seconds, so a run that never completes fails instead of hanging.
            Assert.True(Done.WaitOne(20000));
            return Log;
        }
    }

    private static TibboModule Modules(params string[] modules)
    {
        TibboModule stub = new TibboModule();
        foreach (string m in modules)
        {
            string[] f = m.Split('/');
            stub.Modules.Add(new TibboModule.Module { MAC = f[0], Port = f[1], IP = f[2], Owner = f[3], Device = f[4] });
        }
        return stub;
    }

    [Fact]
    public void ListFindsEachModuleAndItsIP()
    {
        using (TibboModule stub = Modules("0.1.2.3.4.5/1001/127.0.0.11/Lab/Press", "0.1.2.3.4.6/1002/127.0.0.12/Shop/Drill"))
        {
            Run run = new Run();
            run.Port.StartList();
            // The expected order lists every module's port and number first, then the IPs, then
            // completion.
            Assert.Equal(new[] {
                "start",
                "port 0.1.2.3.4.5 Lab Press", "number 0.1.2.3.4.5 1001",
                "port 0.1.2.3.4.6 Shop Drill", "number 0.1.2.3.4.6 1002",
                "ip 0.1.2.3.4.5 127.0.0.11", "ip 0.1.2.3.4.6 127.0.0.12",
                "completed True" }, run.Wait());

            // StopList from the first NewIP: the run ends at that module's logout.
            run = new Run();
            // This handler was added after Run's own, so the NewIP line is logged before StopList
            // runs.
            run.Port.NewIP += (s, e) => run.Port.StopList();
            run.Port.StartList();
            List<string> log = run.Wait();
            Assert.Equal(new[] { "ip 0.1.2.3.4.5 127.0.0.11", "completed False" }, log.GetRange(log.Count - 2, 2));
            Assert.DoesNotContain("ip 0.1.2.3.4.6 127.0.0.12", log);
        }
        using (TibboModule stub = Modules("0.1.2.3.4.7/1003/127.0.0.13/Lab/Saw"))
        {
            // With login refused, WrongData reports it and no NewIP follows.
            stub.Modules[0].RefuseLogin = true;
            Run run = new Run();
            run.Port.StartList();
            List<string> log = run.Wait();
            Assert.Contains("wrong 0.1.2.3.4.7 Login rejected.", log);
            Assert.DoesNotContain(log, line => line.StartsWith("ip "));
        }
    }

    [Fact]
    public void ReadIPAndSetUpAModule()
    {
        using (TibboModule stub = Modules("0.1.2.3.4.5/1001/127.0.0.11/Lab/Press", "0.1.2.3.4.6/1002/127.0.0.12/Shop/Drill"))
        {
            Run run = new Run();
            run.Port.StartReadIP("0.1.2.3.4.6");
            Assert.Equal(new[] { "ip 0.1.2.3.4.6 127.0.0.12", "completed False" }, run.Wait());

            run = new Run();
            run.Port.StartSetupPort("0.1.2.3.4.5", "127.0.0.21", "Office", "Lathe");
            // Setup raises only Completed; the list that follows shows the new owner, device and
            // IP.
            Assert.Equal(new[] { "completed False" }, run.Wait());
            run = new Run();
            run.Port.StartList();
            List<string> log = run.Wait();
            Assert.Contains("port 0.1.2.3.4.5 Office Lathe", log);
            Assert.Contains("ip 0.1.2.3.4.5 127.0.0.21", log);
        }
    }
}
