// Stand-in for the device's owner settings page: writes a name into the binary value Owner of
// HKEY_CURRENT_USER\ControlPanel\Owner, as UTF-16 zero-padded to at least 72 bytes.
using System;
using System.Text;
using Microsoft.Win32;

namespace OwnerSettings
{
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.WriteLine("usage: OwnerSettings.exe NAME");
                return 1;
            }
            byte[] name = Encoding.Unicode.GetBytes(args[0]);
            byte[] owner = new byte[Math.Max(72, name.Length)];
            name.CopyTo(owner, 0);
            RegistryKey key = Registry.CurrentUser.CreateSubKey(@"ControlPanel\Owner");
            key.SetValue("Owner", owner, RegistryValueKind.Binary);
            key.Close();
            return 0;
        }
    }
}
