/*
 * Reads and writes INI entries through the Win32 ANSI private profile functions. Strings are
 * passed by reference in the form the VB runtime marshals.
 */
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace LorroRio
{
	internal static class mArchivosINI
	{

		[DllImport("kernel32" , EntryPoint="GetPrivateProfileStringA" , CharSet=CharSet.Ansi , SetLastError=true , ExactSpelling=true)]
		private static extern int GetPrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpApplicationName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpDefault, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpReturnedString, int nSize, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);
		[DllImport("kernel32" , EntryPoint="WritePrivateProfileStringA" , CharSet=CharSet.Ansi , SetLastError=true , ExactSpelling=true)]
		private static extern int WritePrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpApplicationName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpString, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);
		public static string Leer_Ini(string applicationName, string KeyName, string Defecto, string PathIni)
		{
			// The API reserves one character for the terminating null, so at most 255 characters
			// of a value are returned.
			string S = new string(' ', 256);
			int Ln = GetPrivateProfileString(ref applicationName, ref KeyName, ref Defecto, ref S, Strings.Len(S), ref PathIni);
			// The API returns the count of characters copied, so Left drops the unused trailing
			// spaces; a missing key yields Defecto.
			return Strings.Left(S, Ln);
		}
		public static long Grabar_Ini(string applicationName, string KeyName, string Valor, string PathIni)
		{
			// Returns the API result: nonzero on success, zero on failure. The file is created if
			// it does not exist.
			return WritePrivateProfileString(ref applicationName, ref KeyName, ref Valor, ref PathIni);
		}
	}
}
