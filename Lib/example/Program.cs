/*
 * Sets up the unit on drive E directly through WormAccess, releases that context, then calls
 * Main's entry points in order, printing each status and strOut. AdminLogin comes before
 * RegisterClient because registering needs the admin. The TseSetup status is printed and not
 * checked, so the calls still run on a unit that is already set up.
 */
using System;
using System.Text;
using Lib;

/// <summary>
/// Does the calling program's part: sets up the unit on drive E through WormAccess, then calls
/// Main's entry points and prints each status and strOut.
/// </summary>
internal static class Program
{
    /// <summary>
    /// strIn becomes the initial strOut: the lambda passes its parameter by ref to Main and returns
    /// it with the status.
    /// </summary>
    private static void Call(string name, Func<string, (int, string)> call, string strIn = "")
    {
        (int status, string strOut) = call(strIn);
        Console.WriteLine($"{name}: {status} {strOut}");
    }

    private static void Main()
    {
        string puk, adminPin, timeAdminPin;
        // The using block closes this context before Main.Init opens the drive.
        using (WormAccess unit = new WormAccess('E'))
        {
            unit.DeriveInitialCredentials(out puk, out adminPin, out timeAdminPin);
            unit.TseRunSelfTest("Kasse-1");
            int res = unit.TseSetup(unit.Info().GetSerialNumBytes(), Encoding.ASCII.GetBytes(puk),
                Encoding.ASCII.GetBytes(adminPin), Encoding.ASCII.GetBytes(timeAdminPin), "Kasse-1");
            Console.WriteLine($"TseSetup: {res}");
        }

        Call("Init", s => (Lib.Main.Init("E", ref s), s));
        Call("AdminLogin", s => (Lib.Main.AdminLogin(adminPin, ref s), s));
        Call("RegisterClient", s => (Lib.Main.RegisterClient("Kasse-2", ref s), s));
        Call("UpdateTime", s => (Lib.Main.UpdateTime(timeAdminPin, ref s), s));
        Call("Test", s => (Lib.Main.Test(ref s), s));
        Call("Test2", s => (Lib.Main.Test2(ref s), s));
        Call("Test3", s => (Lib.Main.Test3(ref s), s), "Hello");
        Call("AdminLogin with a wrong PIN", s => (Lib.Main.AdminLogin("00000", ref s), s));
        Call("Dispose", s => (Lib.Main.Dispose(ref s), s));
    }
}
