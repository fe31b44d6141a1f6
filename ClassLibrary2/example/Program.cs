/*
 * Runs one library operation per invocation, chosen by the first argument, and returns 0; with no
 * argument or an unknown one it prints the usage line and returns 1. compile gives Compiler a
 * source path and default CompilerParam, prints the returned error code and writes the listing.
 * protocol opens a client on a descriptor, prints its protocol and extension numbers and closes
 * it. usb prints the scanned serials. modules broadcasts a module search and prints each event it
 * reports.
 */
using System;
using System.Net;
using System.Threading;
using ClassLibrary2;
using CommLibrary;

/// <summary>
/// Does a caller's part, one command a run:
///   compile SOURCE LISTING | protocol DESCRIPTOR | usb | modules BROADCAST-ADDRESS
/// </summary>
class Program
{
    static int Main(string[] args)
    {
        switch (args.Length > 0 ? args[0] : "")
        {
            case "compile":
                CompilerParam settings = new CompilerParam();
                Compiler compiler = new Compiler();
                Console.WriteLine(compiler.Compile(args[1], settings));
                compiler.SaveAsm(args[2], settings);
                return 0;
            case "protocol":
                VELNOVIOVisual client = new VELNOVIOVisual();
                // The descriptor takes the forms the tests use, "IP:address:port" or "USB:serial".
                client.OpenPort(args[1]);
                client.ReadProtocol();
                Console.WriteLine("Protocol " + client.Protocol + ", Extension " + client.Extension);
                client.ClosePort();
                return 0;
            case "usb":
                GenericComm.UsbPort.Scan();
                foreach (string serial in GenericComm.UsbPort.Devices) Console.WriteLine(serial);
                return 0;
            case "modules":
                GenericComm.TibboPort port = new GenericComm.TibboPort { BroadcastAddress = IPAddress.Parse(args[1]) };
                ManualResetEvent done = new ManualResetEvent(false);
                port.NewPort += (s, e) => Console.WriteLine("NewPort " + e.MAC + " owner " + e.Owner + " device " + e.Device);
                port.NewPortNumber += (s, e) => Console.WriteLine("NewPortNumber " + e.MAC + " " + e.Port);
                port.NewIP += (s, e) => Console.WriteLine("NewIP " + e.MAC + " " + e.IP);
                port.WrongData += (s, e) => Console.WriteLine("WrongData " + e.MAC + " " + e.Descr);
                port.NewError += (s, e) => Console.WriteLine("NewError " + e.MAC + " " + e.Descr);
                // Only Completed sets done, so WaitOne below keeps Main from returning until then,
                // and forever if Completed is never raised.
                port.Completed += (s, e) => { Console.WriteLine("Completed"); done.Set(); };
                port.StartList();
                done.WaitOne();
                return 0;
            default:
                Console.WriteLine("usage: Example compile SOURCE LISTING | protocol DESCRIPTOR | usb | modules BROADCAST-ADDRESS");
                return 1;
        }
    }
}
