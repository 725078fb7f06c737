/*
 * xUnit tests for DDRLib, which takes its device ID from the current user's ControlPanel\Owner
 * registry value. The constructor saves that value and Dispose restores or deletes it, so each
 * test can overwrite it freely. Other tests pass the ID explicitly to check the formula operators,
 * five-digit 16-bit code formatting, long IDs and null input.
 */
using System;
using System.Text;
using DeviceDynamicRegistrationLib;
using Microsoft.Win32;
using Xunit;

namespace DeviceDynamicRegistrationLib.Tests
{
    public class DDRLibTests : IDisposable
    {
        const string OwnerKey = @"ControlPanel\Owner";
        /// <summary>
        /// Holds the raw Owner value as it was before the test, or null if the key or value was
        /// absent; Dispose takes null to mean delete.
        /// </summary>
        readonly object savedOwner;

        public DDRLibTests()
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(OwnerKey))
                savedOwner = key == null ? null : key.GetValue("Owner");
        }

        public void Dispose()
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(OwnerKey))
            {
                if (savedOwner == null)
                    key.DeleteValue("Owner", false);
                else
                    key.SetValue("Owner", savedOwner, RegistryValueKind.Binary);
            }
        }

        static void SetOwner(byte[] owner)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(OwnerKey))
                key.SetValue("Owner", owner, RegistryValueKind.Binary);
        }

        static void SetOwner(string name)
        {
            // Pads the UTF-16 name with zeros to 72 bytes, since a shorter value reads as not set;
            // a name longer than 36 characters overflows the buffer and CopyTo throws.
            byte[] owner = new byte[72];
            Encoding.Unicode.GetBytes(name).CopyTo(owner, 0);
            SetOwner(owner);
        }

        [Fact]
        public void CodeForGivenId()
        {
            // A=65: 0*31+65=65, ^0=65; B=66: 65*31+66=2081, ^1=2080; C=67: 2080*31+67=64547, ^2=64545
            Assert.Equal("64545", new DDRLib("key 31 * c + i ^", "ABC").RegistrationCode);
        }

        [Fact]
        public void CodeForThisDevice()
        {
            SetOwner("Pat");
            // last character t=116 at index 2
            Assert.Equal("00118", new DDRLib("c i +").RegistrationCode);
        }

        [Fact]
        public void DeviceIdFromOwnerValue()
        {
            SetOwner("Jane Doe");
            // The UTF-16 bytes come back as the name without the zero padding.
            Assert.Equal("Jane Doe", DDRLib.GetCDUI());
        }

        [Fact]
        public void DeviceIdMissingOrTooShort()
        {
            // A 16-byte unpadded value is treated the same as a missing one.
            SetOwner(Encoding.Unicode.GetBytes("Jane Doe"));
            Assert.Equal("ERROR, C/DUI NOT SET", DDRLib.GetCDUI());
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(OwnerKey))
                key.DeleteValue("Owner", false);
            Assert.Equal("ERROR, C/DUI NOT SET", DDRLib.GetCDUI());
        }

        [Theory]
        [InlineData("7 3 +", 10)]
        [InlineData("7 3 -", 4)]
        [InlineData("7 3 *", 21)]
        [InlineData("7 3 /", 2)]
        [InlineData("7 3 %", 1)]
        [InlineData("6 3 &", 2)]
        [InlineData("6 3 |", 7)]
        [InlineData("6 3 ^", 5)]
        [InlineData("3 2 <<", 12)]
        [InlineData("12 2 >>", 3)]
        [InlineData("2 0 &&", 0)]
        [InlineData("2 0 ||", 1)]
        [InlineData("0 !", 1)]
        [InlineData("-8 ~", 7)]
        [InlineData("7 7 ==", 1)]
        [InlineData("7 3 !=", 1)]
        [InlineData("7 7 >=", 1)]
        [InlineData("3 7 >", 0)]
        [InlineData("3 7 <=", 1)]
        [InlineData("7 3 <", 0)]
        public void Operators(string rpn, int result)
        {
            // These formulas ignore the ID, and the result is padded to five digits, e.g. 10
            // becomes "00010".
            Assert.Equal(result.ToString("00000"), new DDRLib(rpn, "x").RegistrationCode);
        }

        [Fact]
        public void LongIdCountsFirstAndLastFive()
        {
            // ABCDE = 65..69 (335) and HIJKL = 72..76 (370); F and G are left out
            Assert.Equal("00705", new DDRLib("key c +", "ABCDEFGHIJKL").RegistrationCode);
        }

        [Theory]
        [InlineData("70000", "04464")]
        [InlineData("3 7 -", "65532")]
        public void CodeIsLow16BitsAsFiveDigits(string rpn, string code)
        {
            // Only the low 16 bits are kept: 70000 - 65536 = 4464, and 3 - 7 = -4 wraps to 65532.
            Assert.Equal(code, new DDRLib(rpn, "x").RegistrationCode);
        }

        [Fact]
        public void NullFormulaThrows()
        {
            Assert.Throws<ArgumentNullException>(() => new DDRLib(null, "ABC"));
        }
    }
}
