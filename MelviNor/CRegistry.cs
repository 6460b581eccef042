/*
 * Reads registry values through a small handle layer over Microsoft.Win32.Registry that mimics the
 * Win32 registry calls. RegOpenKeyEx opens a subkey under a predefined root and stores it in a
 * shared static table under a new integer handle. RegQueryValueEx reads a value and packs it into
 * a string with one char per byte plus trailing NULs, and RegCloseKey removes the handle and
 * closes its key. OpenKey must succeed before Value is called; it keeps one open handle, shared by
 * every instance, and closes the previous handle before opening another. Value then unpacks the
 * string back into a string or an int.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;



namespace MelviNor
{
	/// <summary>
	/// Summary description for CRegistry.
	/// </summary>
	public class CRegistry
	{
		public CRegistry()
		{
		}
		//Registry Return Values
		private const int ERROR_SUCCESS = 0;
		private const int READ_CONTROL = 0x20000;
		
		//Registry Constants
		private const int KEY_QUERY_VALUE = 0x0001;
		private const int KEY_SET_VALUE = 0x0002;
		private const int KEY_CREATE_SUB_KEY = 0x0004;
		private const int KEY_ENUMERATE_SUB_KEYS = 0x0008;
		private const int KEY_NOTIFY = 0x0010;
		private const int KEY_CREATE_LINK = 0x0020;
		private const int KEY_ALL_ACCESS = READ_CONTROL | KEY_QUERY_VALUE | KEY_SET_VALUE | KEY_CREATE_SUB_KEY | KEY_ENUMERATE_SUB_KEYS | KEY_NOTIFY | KEY_CREATE_LINK;
		/// <summary>
		/// Works out to 0x20000 + 0x1 + 0x8 = 0x20009, which is 131081, the same bits as
		/// regAccessReadOnly.
		/// </summary>
		private const int KEY_READONLY_ACCESS = READ_CONTROL | KEY_QUERY_VALUE | KEY_ENUMERATE_SUB_KEYS;
		
		//Registry Data Type Constants
		private const int REG_NONE = 0;
		private const int REG_SZ = 1;
		private const int REG_EXPAND_SZ = 2;
		private const int REG_BINARY = 3;
		private const int REG_DWORD = 4;
		private const int REG_DWORD_BIG_ENDIAN = 5;
		private const int REG_DWORD_LITTLE_ENDIAN = 4;
		private const int REG_LINK = 6;
		private const int REG_MULTI_SZ = 7;
		private const int REG_FULL_RESOURCE_DESCRIPTOR = 9;
		
	
		
		//Register Access Rights enumeration
		public enum enumRegAccess 
		{
			regAccessReadOnly = 131081 ,
			/// <summary>
			/// Read-only bits plus set-value and create-subkey: 0x20009 | 0x2 | 0x4 = 0x2000F.
			/// </summary>
			regAccessWrite = regAccessReadOnly | regFlagSetValue | regFlagCreateSubKey,
			regAccessAll = KEY_ALL_ACCESS,
			regFlagQueryValue = KEY_QUERY_VALUE,
			regFlagSetValue = KEY_SET_VALUE,
			regFlagCreateSubKey = KEY_CREATE_SUB_KEY,
			regFlagEnermerateSubKeys = KEY_ENUMERATE_SUB_KEYS,
			regFlagNotify = KEY_NOTIFY,
			regFlagCreateLink = KEY_CREATE_LINK
		}
		
		//HKEY Value enumeration
		public enum enumRegHKValue 
		{
			/// <summary>
			/// These values are above int.MaxValue, so unchecked casts store them as negative ints;
			/// RegOpenKeyEx casts them back to pick the root.
			/// </summary>
			HK_ClassesRoot = unchecked((int)0x80000000) ,
			HK_CurrentUser = unchecked((int)0x80000001) ,
			HK_LocalMachine = unchecked((int)0x80000002) ,
			HK_Users = unchecked((int)0x80000003) ,
			HK_PerformanceData = unchecked((int)0x80000004) ,
			HK_CurrentConfig	= unchecked((int)0x80000005) ,
			HK_DynData	= unchecked((int)0x80000006) ,
			HK_Undefined = 0
		}

		//Registry calls, on the framework's Microsoft.Win32.Registry (advapi32 is not on every platform):
		//a handle numbers an open RegistryKey.
		private const int ERROR_FILE_NOT_FOUND = 2;
		/// <summary>
		/// Maps each handle given out by RegOpenKeyEx to its open key; every read or write of this
		/// table happens under a lock on it.
		/// </summary>
		private static readonly Dictionary<int, RegistryKey> mcolKeys = new Dictionary<int, RegistryKey>();
		/// <summary>
		/// Last handle issued; handles count up from 1, so the first ones stay clear of the -1 that
		/// OpenKey uses for no key.
		/// </summary>
		private static int mlLastHandle;

		/// <summary>
		/// An unknown handle returns ERROR_FILE_NOT_FOUND; a known one is removed from the table
		/// before its key is closed.
		/// </summary>
		private static int RegCloseKey(int hKey)
		{
			lock (mcolKeys)
			{
				RegistryKey clsKey;
				if (!mcolKeys.TryGetValue(hKey, out clsKey)) return ERROR_FILE_NOT_FOUND;
				mcolKeys.Remove(hKey);
				clsKey.Close();
				return ERROR_SUCCESS;
			}
		}
		private static int RegOpenKeyEx(int hKey, string lpSubKey, int ulOptions, int samDesired, ref int phkResult)
		{
			RegistryKey clsRoot;
			// Only these five roots are mapped; PerformanceData, DynData, Undefined and any other
			// value report ERROR_FILE_NOT_FOUND.
			switch ((enumRegHKValue) hKey)
			{
				case enumRegHKValue.HK_ClassesRoot: clsRoot = Registry.ClassesRoot; break;
				case enumRegHKValue.HK_CurrentUser: clsRoot = Registry.CurrentUser; break;
				case enumRegHKValue.HK_LocalMachine: clsRoot = Registry.LocalMachine; break;
				case enumRegHKValue.HK_Users: clsRoot = Registry.Users; break;
				case enumRegHKValue.HK_CurrentConfig: clsRoot = Registry.CurrentConfig; break;
				default: return ERROR_FILE_NOT_FOUND;
			}
			// The key is writable only if samDesired has KEY_SET_VALUE or KEY_CREATE_SUB_KEY, so
			// regAccessReadOnly (0x20009) opens it read-only while regAccessWrite and regAccessAll
			// open it writable.
			RegistryKey clsKey = clsRoot.OpenSubKey(lpSubKey, (samDesired & (KEY_SET_VALUE | KEY_CREATE_SUB_KEY)) != 0);
			// A missing subkey returns before phkResult is assigned, so the caller's variable
			// keeps its old value.
			if (clsKey == null) return ERROR_FILE_NOT_FOUND;
			lock (mcolKeys)
			{
				phkResult = ++mlLastHandle;
				mcolKeys[phkResult] = clsKey;
			}
			return ERROR_SUCCESS;
		}
		private static int RegQueryValueEx(int hKey, string lpValueName, int lpReserved, ref int lpType, ref string lpData, ref int lpcbData)
		{
			RegistryKey clsKey;
			lock (mcolKeys)
				if (!mcolKeys.TryGetValue(hKey, out clsKey)) return ERROR_FILE_NOT_FOUND;
			// Trailing NULs are trimmed, so the name "\0" that Value passes for an empty name
			// reads the key's default value. Expandable strings come back unexpanded, and a
			// missing value returns ERROR_FILE_NOT_FOUND.
			object oValue = clsKey.GetValue(lpValueName.TrimEnd('\0'), null, RegistryValueOptions.DoNotExpandEnvironmentNames);
			if (oValue == null) return ERROR_FILE_NOT_FOUND;
			switch (clsKey.GetValueKind(lpValueName.TrimEnd('\0')))
			{
				case RegistryValueKind.DWord:
					lpType = REG_DWORD;
					int iValue = (int) oValue;
					// Packs the int low byte first; for example, 0x12345678 becomes the chars
					// 0x78, 0x56, 0x34, 0x12.
					lpData = new string(new char[] { (char) (iValue & 0xFF), (char) ((iValue >> 8) & 0xFF), (char) ((iValue >> 16) & 0xFF), (char) ((iValue >> 24) & 0xFF) });
					break;
				case RegistryValueKind.MultiString:
					lpType = REG_MULTI_SZ;
					// For example, {"a","b"} becomes "a\0b\0\0", which has length 5.
					lpData = string.Join("\0", (string[]) oValue) + "\0\0";
					break;
				case RegistryValueKind.Binary:
					lpType = REG_BINARY;
					// Each byte becomes one char with the same code, from 0 to 255.
					lpData = new string(Array.ConvertAll((byte[]) oValue, b => (char) b));
					break;
				case RegistryValueKind.ExpandString:
					lpType = REG_EXPAND_SZ;
					lpData = oValue + "\0";
					break;
				default:
					// Any other kind is reported as REG_SZ holding the value's string form.
					lpType = REG_SZ;
					lpData = oValue + "\0";
					break;
			}
			// The length is counted in chars and includes the trailing NULs; for binary and DWORD
			// data it equals the byte count.
			lpcbData = lpData.Length;
			return ERROR_SUCCESS;
		}
		
		//Registry Value Types
		public enum enumRegValueTypes 
		{
			 regTypeUndefined = REG_NONE,
			 regTypeString = REG_SZ,
			 regTypeExpandString = REG_EXPAND_SZ,
			 regTypeBinary = REG_BINARY,
			 regTypeDWord = REG_DWORD_LITTLE_ENDIAN,
			 regTypeDWordBigEndian = REG_DWORD_BIG_ENDIAN,
			 regTypeLink = REG_LINK,
			 regTypeMultiArrayString = REG_MULTI_SZ,
			 regTypeFullResourceDescriptor = REG_FULL_RESOURCE_DESCRIPTOR
		}
		
		private string msKeyName;
		/// <summary>
		/// Static, so all instances share one open handle while key name, root and rights belong to
		/// each instance; -1 means no key is open.
		/// </summary>
		private static int mlhKEY = -1; //I know this should not be used
		private enumRegHKValue meKeyType;
		/// <summary>
		/// Passed as samDesired when opening; at its default of zero the key opens read-only.
		/// </summary>
		private enumRegAccess meAccessRights;
		
		/// <summary>
		/// Returns true only when this call opened the key.
		/// </summary>
		public bool OpenKey(enumRegHKValue eHKey, string sKeyName)
		{
			int lReturn;
			bool bOpenKey = false;
			
			// Asking for the key already held, by root and name, returns false without reopening it.
			if(msKeyName == sKeyName && meKeyType == eHKey)
			{
				return false;
			}
			if(mlhKEY != -1)
			{
				// The close result is not checked; the open below overwrites it.
				lReturn = RegCloseKey(mlhKEY);
			}
			
			// mlhKEY is passed by ref and receives the new handle only on success.
			lReturn = RegOpenKeyEx((int) eHKey, sKeyName, 0, (int) meAccessRights, ref mlhKEY);
			
			if(lReturn != ERROR_SUCCESS)
			{
				// This reset is needed because a failed open leaves the handle of the key just
				// closed in mlhKEY.
				mlhKEY = -1;
				msKeyName = "";
				meKeyType = eHKey;
				bOpenKey = false;
			}
			else
			{
				msKeyName = sKeyName;
				meKeyType = eHKey;
				return true;
			}
			return bOpenKey;
		}
		
		/// <summary>
		/// Returns the value as a string or, for DWORDs, as an int; a failed read returns the
		/// one-char string "\0" instead of throwing.
		/// </summary>
		public object Value(string sValueName, enumRegValueTypes eValueType)
		{
			int lReturn;
			int lValueType = REG_NONE;
			string sBuffer;
			int lBufferSize;
			int i;
			string sBinary = "";
			object BackValue;
			
			if(mlhKEY == -1)
			{
				throw new Exception("CRegistry.Value, Registry Key not opened");
			}
			
			// Placeholder only: RegQueryValueEx replaces both the buffer and its size.
			sBuffer = new string('0', 1024);
			lBufferSize = 1024;

			if(sValueName.Length == 0)
			{
				lReturn = RegQueryValueEx(mlhKEY, Convert.ToChar(0).ToString(), 0, ref lValueType, ref sBuffer, ref lBufferSize);
			}
			else
			{
				lReturn = RegQueryValueEx(mlhKEY, sValueName, 0, ref lValueType, ref sBuffer, ref lBufferSize);
			}

			if(lReturn != ERROR_SUCCESS)
			{
				return Convert.ToChar(0).ToString();
			}
			
			switch(lValueType)
			{
				case REG_BINARY:
					eValueType = enumRegValueTypes.regTypeBinary;
					BackValue = sBuffer.Substring(0, lBufferSize);
					break;
				case REG_MULTI_SZ:
					eValueType = enumRegValueTypes.regTypeMultiArrayString;
					if(lBufferSize > 0)
					{
						// Strips up to two trailing NULs, so "a\0b\0\0" of length 5 becomes "a\0b"
						// and an empty list "\0\0" becomes "".
						if (sBuffer[lBufferSize-1] == 0)
							lBufferSize--;
						if (sBuffer[lBufferSize-1] == 0)
							lBufferSize--;
						BackValue = sBuffer.Substring(0, lBufferSize);
					}
					else
					{
						BackValue = "";
					}
					break;
				case REG_SZ:
				case REG_EXPAND_SZ:
					// Expandable strings are returned unexpanded and reported as ordinary strings.
					eValueType = enumRegValueTypes.regTypeString;
					if(lBufferSize > 0)
					{
						if (sBuffer[lBufferSize-1] == 0)
							lBufferSize--;
						BackValue = sBuffer.Substring(0, lBufferSize);
					}
					else
					{
						BackValue = "";
					}
					break;
				// This has the same number as REG_DWORD, so DWORD values take this case.
				case REG_DWORD_LITTLE_ENDIAN:
					eValueType = enumRegValueTypes.regTypeDWord;
					for(i = 1; i <= 4; i++)
						sBinary = ((int) sBuffer[i - 1]).ToString("X2") + sBinary;
					BackValue = Convert.ToInt32(sBinary, 16);
					break;
				case REG_DWORD_BIG_ENDIAN:
					eValueType = enumRegValueTypes.regTypeDWord;
					for(i = 1; i <= 4; i++)
						sBinary = sBinary + ((int) sBuffer[i - 1]).ToString("X2");
					BackValue = Convert.ToInt32(sBinary, 16);
					break;
				default:
					throw new Exception("CRegistry.Value, Registry Key Type not supported");
			}
			return BackValue;
		}
	}
}
