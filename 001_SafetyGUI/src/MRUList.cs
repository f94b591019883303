using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using SafetyGUI.Properties;

namespace SafetyGUI
{
	/// <summary>
	/// The most recently used project files, newest first, kept in the current user's registry
	/// under the application's root key.
	/// </summary>
	class MRUList
	{
		private const int MAX_ENTRIES = 10;

		private readonly List<string> _items = new List<string>();

		/// <summary>
		/// Files that no longer exist are left out.
		/// </summary>
		public MRUList()
		{
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(KeyName))
			{
				for (int i = 0; key != null && i < MAX_ENTRIES; i++)
				{
					var filename = key.GetValue("File" + i) as string;
					if (filename != null && File.Exists(filename))
					{
						_items.Add(filename);
					}
				}
			}
		}

		private static string KeyName
		{
			get { return Resources.strRegistryRootKey + "\\MRU"; }
		}

		public IReadOnlyList<string> Items
		{
			get { return _items; }
		}

		public void Add(string filename)
		{
			filename = Path.GetFullPath(filename);
			_items.Remove(filename);
			_items.Insert(0, filename);
			if (_items.Count > MAX_ENTRIES)
			{
				_items.RemoveAt(MAX_ENTRIES);
			}

			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(KeyName))
			{
				for (int i = 0; i < MAX_ENTRIES; i++)
				{
					if (i < _items.Count)
					{
						key.SetValue("File" + i, _items[i]);
					}
					else
					{
						key.DeleteValue("File" + i, false);
					}
				}
			}
		}
	}
}
