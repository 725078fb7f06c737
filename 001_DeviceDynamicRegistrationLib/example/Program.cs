/*
 * Prints a registration code computed from the formula given as the first argument, for this
 * device's ID or for an ID given as the second argument; other argument counts print usage and
 * return 1.
 */
using System;
using DeviceDynamicRegistrationLib;

namespace Example
{
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 1)
            {
                Console.WriteLine("Device ID: " + DDRLib.GetCDUI());
                Console.WriteLine("Registration code: " + new DDRLib(args[0]).RegistrationCode);
                return 0;
            }
            if (args.Length == 2)
            {
                // The second argument is used as the ID instead of this device's.
                Console.WriteLine("Registration code: " + new DDRLib(args[0], args[1]).RegistrationCode);
                return 0;
            }
            Console.WriteLine("usage: Example.exe RPN [ID]");
            return 1;
        }
    }
}
