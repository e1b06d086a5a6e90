/*
 * Parses a library name, serial port, amount and reference, runs one Sale through that library's
 * ECRLib, disconnects, and prints each reply field on its own line. Exit code 2 means wrong usage,
 * 1 a failure reported through Fail, and 0 a printed reply.
 */
using System;
using System.Collections;
using System.Globalization;

// Example: connect to a terminal, run one Sale, print the reply fields and disconnect.
//   mono Sale.exe ECRT1000|ELVERIA|P400DORMENEX <port> <amount> <reference>
class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 4)
        {
            Console.Error.WriteLine("usage: Sale.exe ECRT1000|ELVERIA|P400DORMENEX <port> <amount> <reference>");
            return 2;
        }
        string port = args[1], reference = args[3];
        // InvariantCulture makes "12.34" read the same on any system locale; "12,34" would be read
        // as 1234, because the comma counts as a group separator.
        double amount = double.Parse(args[2], CultureInfo.InvariantCulture);
        IDictionary reply;
        switch (args[0])
        {
            case "ECRT1000":
                var ecrt = new ECRT1000.ECRLib();
                if (!ecrt.Connect(port)) return Fail("cannot open " + port);
                reply = ecrt.Sale(amount, reference);
                ecrt.Disconnect();
                break;
            case "ELVERIA":
                var elveria = new ELVERIA.ECRLib();
                if (!elveria.Connect(port)) return Fail("cannot open " + port);
                reply = elveria.Sale(amount, reference);
                elveria.Disconnect();
                break;
            case "P400DORMENEX":
                var p400 = new P400DORMENEX.ECRLib();
                if (!p400.Connect(port)) return Fail("cannot open " + port);
                reply = p400.Sale(amount, reference);
                p400.Disconnect();
                break;
            default:
                return Fail("unknown library " + args[0]);
        }
        // Every branch has already called Disconnect, so a null reply only sets the exit code.
        if (reply == null) return Fail("the terminal gave no reply");
        foreach (DictionaryEntry field in reply)
        {
            // Binary values print as dash-separated hex, such as 0A-FF; all others print through
            // their own ToString.
            object value = field.Value is byte[] ? BitConverter.ToString((byte[])field.Value) : field.Value;
            Console.WriteLine("{0} = {1}", field.Key, value);
        }
        return 0;
    }

    static int Fail(string message)
    {
        Console.Error.WriteLine(message);
        return 1;
    }
}
