// Example caller of nsEVBEVIK.nsRedirect: one job of TDBDUIFactory per command line.
using System;
using nsEVBEVIK.nsRedirect;

internal static class Program
{
    private static int Main(string[] args)
    {
        // The factory is disposed when the block exits, including on the early return from each
        // command case.
        using (var factory = new TDBDUIFactory())
        {
            IDBDUIV2Internal dbdui = factory.GetDBDUIV2Internal();
            string response, responseData;
            // A missing first argument becomes the empty string, which matches no case and falls
            // through to the usage text.
            switch (args.Length > 0 ? args[0] : "")
            {
                case "list":
                    string type = args.Length > 1 ? args[1] : "";
                    // TE, BT and KA each have their own list call; any other value, including an
                    // empty or missing type, is passed to GetProductList as it stands.
                    Console.WriteLine(type == "TE" ? dbdui.GetTEProductList() : type == "BT" ? dbdui.GetBTProductList()
                        : type == "KA" ? dbdui.GetKAProductList() : dbdui.GetProductList(type));
                    return 0;
                case "login":
                    Console.WriteLine(dbdui.SetLoginInformation(args[1], args[2], args[3]));
                    return 0;
                case "user":
                    string user;
                    // The call's return value is printed first, followed by the user name from the
                    // out parameter.
                    Console.WriteLine(dbdui.GetCurrentLoginUserName(args[1], out user) + " " + user);
                    return 0;
                case "files":
                    Console.WriteLine(dbdui.GetLogFile(args[1]));
                    Console.WriteLine(dbdui.GetCommFile(args[1]));
                    return 0;
                case "send":
                    Console.WriteLine(dbdui.SendXML(args[1], args[2], out response));
                    Console.WriteLine(response);
                    return 0;
                case "process":
                    // The DATA argument is optional; without it, an empty string is sent.
                    Console.WriteLine(dbdui.ProcessXML(args[1], args[2], args.Length > 3 ? args[3] : "", out response, out responseData));
                    Console.WriteLine(response);
                    Console.WriteLine(responseData);
                    return 0;
                case "reset":
                    dbdui.ResetActiveConnections();
                    Console.WriteLine("connections reset");
                    return 0;
            }
            // An unknown or missing command prints this usage text and returns exit code 1, while
            // every handled command returns 0.
            Console.WriteLine("usage: RedirectExample list [TE|BT|KA|type] | login GUID USER PASSWORD | user GUID | files GUID\n"
                + "       | send GUID REQUEST | process GUID REQUEST [DATA] | reset");
            return 1;
        }
    }
}
