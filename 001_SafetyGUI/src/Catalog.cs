/*
 * Builds an in-memory catalog of pre-configuration files by walking a base directory and all its
 * subdirectories once, in the constructor. Every file whose extension PreConfigFile accepts is
 * loaded by its path relative to the base. Files that fail to load are logged to the main form and
 * skipped rather than stopping the scan. Lookups then search the loaded list by filename or by
 * hardware code and version string.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace SafetyGUI
{
	class Catalog
	{
		public Catalog(string catalogBasedir, IMainForm mainForm)
		{
			// A missing directory is shown in a message box and then thrown as ArgumentException,
			// so no empty catalog is built.
			if (!Directory.Exists(catalogBasedir))
			{
				MessageBox.Show("Catalog dir not found: " + catalogBasedir, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
				throw new ArgumentException("catalogBasedir");
			}

			_preConfigFiles = new List<PreConfigFile>();

			var fileEnumerator = Directory.EnumerateFiles(catalogBasedir, "*.*", SearchOption.AllDirectories)
				.Where(f => PreConfigFile.IsValidExtension(f));

			foreach (string filename in fileEnumerator)
			{
				try
				{
					string relPathname = Utils.GetRelativePath(catalogBasedir, filename);

					PreConfigFile preConfigFile = PreConfigFile.Load(catalogBasedir, relPathname);
					_preConfigFiles.Add(preConfigFile);
				}

				catch (Exception exception)
				{
					string message = string.Format(Properties.Resources.msgPreConfigFileLoadError, filename, exception.Message);
					mainForm.Log(message, null);

					// The inner message is logged as a second line, since it often holds the
					// underlying cause.
					if (exception.InnerException != null)
					{
						mainForm.Log(exception.InnerException.Message, null);
					}
				}
			}
		}

		private List<PreConfigFile> _preConfigFiles;

		public IReadOnlyList<PreConfigFile> PreConfigFiles
		{
			get { return _preConfigFiles; }
		}

		public PreConfigFile FindByFilename(string filename)
		{
			// Exact, case-sensitive comparison; returns the first match, or null if none.
			return _preConfigFiles.Find(item => item.Filename == filename);
		}

		public PreConfigFile FindByCodeAndVersion(uint hwCode, uint fwVersion)
		{
			// On a little-endian machine, indices 3 and 2 are the two most significant bytes. For
			// example, 0x01020000 gives bytes 00 00 02 01, so major 1, minor 2 and "1.2"; the
			// lower two bytes are ignored.
			byte[] bufVersion = BitConverter.GetBytes(fwVersion);
			byte major = bufVersion[3], minor = bufVersion[2];
			string strVersion = major + "." + minor;

			return FindByCodeAndVersion(hwCode, strVersion);
		}

		public PreConfigFile FindByCodeAndVersion(uint hwCode, string strVersion)
		{
			return _preConfigFiles.Find(item => item.code == hwCode && item.version == strVersion);
		}
	}
}
