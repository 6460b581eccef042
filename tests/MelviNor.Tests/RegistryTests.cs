/*
 * Checks that CRegistry reads values only from a key that opened successfully, returns string
 * values as strings and DWORD values as ints, and resolves the same subkey path against whichever
 * root hive it is given. The test first writes a uniquely named key under both CurrentUser and
 * LocalMachine, then deletes both trees afterwards.
 */
using System;
using MelviNor;
using Microsoft.Win32;
using Xunit;

public class RegistryTests
{
    [Fact]
    public void OpenKeyReadsStringAndDWordValuesAndAMissingKeyStaysUnopened()
    {
        // A fresh GUID in "N" format keeps each run from reading keys that an earlier run left
        // behind.
        string sKeyName = @"Software\MelviNor.Tests\" + Guid.NewGuid().ToString("N");
        using (RegistryKey clsKey = Registry.CurrentUser.CreateSubKey(sKeyName))
        {
            clsKey.SetValue("DBServer", "127.0.0.1,1433");
            clsKey.SetValue("Port", 8080, RegistryValueKind.DWord);
        }
        using (RegistryKey clsKey = Registry.LocalMachine.CreateSubKey(sKeyName))
        {
            clsKey.SetValue("DBServer", "machine");
        }
        try
        {
            var clsRegistry = new CRegistry();
            Assert.False(clsRegistry.OpenKey(CRegistry.enumRegHKValue.HK_CurrentUser, sKeyName + @"\Missing"));
            // After a failed OpenKey no key is open, so reading throws. Assert.Throws matches only
            // the exact Exception type, not a subclass.
            Assert.Throws<Exception>(() => clsRegistry.Value("DBServer", CRegistry.enumRegValueTypes.regTypeString));

            Assert.True(clsRegistry.OpenKey(CRegistry.enumRegHKValue.HK_CurrentUser, sKeyName));
            Assert.Equal("127.0.0.1,1433", clsRegistry.Value("DBServer", CRegistry.enumRegValueTypes.regTypeString));
            Assert.Equal(8080, clsRegistry.Value("Port", CRegistry.enumRegValueTypes.regTypeDWord));

            // The same key name under another root is that root's key.
            Assert.True(clsRegistry.OpenKey(CRegistry.enumRegHKValue.HK_LocalMachine, sKeyName));
            Assert.Equal("machine", clsRegistry.Value("DBServer", CRegistry.enumRegValueTypes.regTypeString));
        }
        finally
        {
            Registry.CurrentUser.DeleteSubKeyTree(sKeyName);
            Registry.LocalMachine.DeleteSubKeyTree(sKeyName);
        }
    }
}
