using System;
using System.IO;
using System.Text.RegularExpressions;

namespace SafetyGUI
{
	static class Utils
	{
		/// <summary>
		/// Path of path relative to the folder basePath, e.g. "sub/x.pcf.xml" for
		/// basePath "/cat" and path "/cat/sub/x.pcf.xml".
		/// </summary>
		public static string GetRelativePath(string basePath, string path)
		{
			var baseUri = new Uri(Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
			string relPath = Uri.UnescapeDataString(baseUri.MakeRelativeUri(new Uri(Path.GetFullPath(path))).ToString());
			return relPath.Replace('/', Path.DirectorySeparatorChar);
		}

		/// <summary>
		/// Turns escape sequences kept in resource texts, such as "\n", into the characters they stand for.
		/// </summary>
		public static string ReplaceEscape(this string text)
		{
			return Regex.Unescape(text);
		}
	}
}
