using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Text;
using Crypter;
using SafetyGUI.Properties;

namespace SafetyGUI
{
	/// <summary>
	/// A project: the values of one catalog module's parameters, with the connection settings and
	/// the change log. The .scf file holds the validated safe file (plain and inverted halves) and
	/// this object's data members, encrypted; the values are read back from the plain half.
	/// </summary>
	[DataContract()]
	class Project : BaseDocument
	{
		#region -- member variables -------------------------------------------------------

		[DataMember(Name = "PreConfigFile")] private string _preConfigFilename;
		[DataMember(Name = "CommString")] private string _commString;
		[DataMember(Name = "SerialNo")] private uint _serialNo;
		[DataMember(Name = "LastPassword")] private string _lastPassword;
		[DataMember(Name = "Version")] private uint _version;
		[DataMember(Name = "ChangeLog")] private List<ChangeLogEntry> _changeLog;
		/// <summary>
		/// Confirmed value of each safe file slot, null where none was confirmed; filled when saving.
		/// </summary>
		[DataMember(Name = "ConfirmedValues")] private uint?[] _confirmedValues;

		/// <summary>
		/// The catalog module of the project; not serialized, found again by its file name.
		/// </summary>
		public PreConfigFile preConfigFile;

		private List<ParamValue> _values;
		private Crypter.Crypter _crypter;

		#endregion


		#region -- constructor and loading --------------------------------------------------------

		/// <summary>
		/// A new untitled project whose values are the module's defaults; its CRC is 0 until the first Validate.
		/// </summary>
		public Project(IMainForm mainForm, PreConfigFile preConfigFile) : base(mainForm)
		{
			_changeLog = new List<ChangeLogEntry>();
			SetValues(preConfigFile, null);
		}

		private void SetValues(PreConfigFile pcf, uint[] stringA)
		{
			preConfigFile = pcf;
			_preConfigFilename = pcf.Filename;
			_crypter = new Crypter.Crypter();
			_values = new List<ParamValue>();

			foreach (ParamDefinition paramDef in pcf.parameters)
			{
				for (uint sub = 0; sub < paramDef.subindexes; sub++)
				{
					var value = new ParamValue(this, paramDef, sub, paramDef.defval);
					if (stringA != null)
					{
						value.RawValue = stringA[value.Slot];
						value.RawConfirmedValue = _confirmedValues != null ? _confirmedValues[value.Slot] : null;
					}
					_values.Add(value);
				}
			}
		}

		/// <summary>
		/// Opens a .scf file. Throws when the file cannot be read, its module is not in the catalog or
		/// its safe file does not match the module.
		/// </summary>
		public static Project Deserialize(string filename, IMainForm mainForm, Catalog catalog)
		{
			var decrypter = new Decrypter.Decrypter();
			Project prj = DeserializeFromBuffer<Project>(decrypter.LoadFromFile(filename), filename, mainForm);

			PreConfigFile pcf = catalog.FindByFilename(prj._preConfigFilename);
			if (pcf == null)
			{
				throw new FileNotFoundException(string.Format(Resources.msgPreConfigFileNotFound, Resources.strAppName, prj._preConfigFilename));
			}

			var (stringA, _) = decrypter.Validate(pcf.CRC, pcf.CRCObjectOffset);
			prj.SetValues(pcf, stringA);
			return prj;
		}

		#endregion


		#region -- properties -----------------------------------------------------------------------

		public string CommString
		{
			get { return _commString; }
			set { SetMember(ref _commString, value); }
		}

		public uint SerialNo
		{
			get { return _serialNo; }
			set { SetMember(ref _serialNo, value); }
		}

		public string LastPassword
		{
			get { return _lastPassword; }
			set { SetMember(ref _lastPassword, value); }
		}

		/// <summary>
		/// Counts the downloads of this project.
		/// </summary>
		public uint Version
		{
			get { return _version; }
		}

		public IReadOnlyList<ChangeLogEntry> ChangeLog
		{
			get { return _changeLog; }
		}

		private void SetMember<T>(ref T member, T value)
		{
			if (!EqualityComparer<T>.Default.Equals(member, value))
			{
				member = value;
				ModifiedFlag = true;
			}
		}

		#endregion


		#region -- values and validation ------------------------------------------------------

		public List<ParamValue> GetAllValuesInFunction(SafetyFunction func, bool withNoAccess)
		{
			return _values.FindAll(v => v.ParamDef.ParentSafetyFunction == func && (withNoAccess || v.ParamDef.access != ParamAccess.NO));
		}

		/// <summary>
		/// Checks every value and builds the safe file; the first invalid value is logged with the
		/// ParamValue as its data. validateOutput also logs a success.
		/// </summary>
		public bool Validate(bool validateOutput)
		{
			try
			{
				BuildSafeFile();
				if (validateOutput)
				{
					MainForm.Log(Resources.msgPrjValidated);
				}
				return true;
			}
			catch (InvalidValueException e)
			{
				ParamValue value = _values.Find(v => v.Slot == e.Index);
				MainForm.Log(GetValidateMessage(e.Result, value), value);
				MainForm.Log(Resources.msgParamsCheckError);
				return false;
			}
		}

		private void BuildSafeFile()
		{
			int count = (int)(preConfigFile.SafeFileSize / 2);
			var values = new uint[count];
			var validators = new IParamValidator[count];
			foreach (ParamValue value in _values)
			{
				values[value.Slot] = value.RawValue;
				validators[value.Slot] = value.ParamDef;
			}
			_crypter.Validate(values, validators, preConfigFile.CRC, preConfigFile.CRCObjectOffset);
		}

		private static string GetValidateMessage(ValidateResult result, ParamValue value)
		{
			switch (result)
			{
				case ValidateResult.outOfRange:
					return FillPlaceholders(Resources.strOutOfRange, value.Name, value.Index, value.Min, value.Value, value.Max);
				case ValidateResult.invalidEnumElem:
					return FillPlaceholders(Resources.strInvalidEnumElem, value.Name, value.Index, value.Value,
						string.Join(", ", value.ParamDef.ParamEnumElems.Select(elem => elem.name)));
				case ValidateResult.mustBeEven:
					return string.Format(Resources.msgInvalidValue, value.Name) + " " + Resources.strMustBeEven;
				case ValidateResult.mustBeOdd:
					return string.Format(Resources.msgInvalidValue, value.Name) + " " + Resources.strMustBeOdd;
				default:
					return string.Format(Resources.msgInvalidValue, value.Name);
			}
		}

		/// <summary>
		/// Replaces %1, %2 ... with the arguments in order.
		/// </summary>
		private static string FillPlaceholders(string text, params string[] args)
		{
			for (int i = 0; i < args.Length; i++)
			{
				text = text.Replace("%" + (i + 1), args[i]);
			}
			return text;
		}

		/// <summary>
		/// The CRC of the last successful validation, 0 before it.
		/// </summary>
		public uint GetCRC()
		{
			return _crypter.IsValidated ? _crypter.SaveToBuffer()[preConfigFile.CRCObjectOffset] : 0;
		}

		/// <summary>
		/// The safe file for a download, built from the current values; throws when one is invalid.
		/// </summary>
		public uint[] GetSafeFileContents()
		{
			BuildSafeFile();
			return _crypter.SaveToBuffer();
		}

		/// <summary>
		/// Takes the values of a safe file uploaded from the target; throws when its CRC or inverted half is wrong.
		/// </summary>
		public void LoadSafeFileValuesFromBuf(uint[] buf)
		{
			var decrypter = new Decrypter.Decrypter();
			decrypter.LoadFromBuf(buf);
			var (stringA, _) = decrypter.Validate(preConfigFile.CRC, preConfigFile.CRCObjectOffset);

			foreach (ParamValue value in _values)
			{
				value.RawValue = stringA[value.Slot];
			}
			ModifiedFlag = true;
		}

		/// <summary>
		/// Logs each value of a safety function that is not confirmed, with the value as its data.
		/// </summary>
		public bool IsFullyConfirmed()
		{
			bool confirmed = true;
			foreach (ParamValue value in _values)
			{
				if (value.ParamDef.ParentSafetyFunction != null && !value.IsConfirmed)
				{
					MainForm.Log(Resources.msgValueUnconfirmed.Replace("%1", value.Name), value);
					confirmed = false;
				}
			}

			if (confirmed)
			{
				MainForm.Log(Resources.msgAllValuesConfirmed);
			}
			return confirmed;
		}

		/// <summary>
		/// Puts the password, a decimal number as the target's session takes it, into the password
		/// object. Returns true when the value changed.
		/// </summary>
		public bool SetNewPassword(string pwd)
		{
			uint password = uint.Parse(pwd);
			ParamValue value = _values.Find(v => v.ParamDef.index == PreConfigFile.OBJINDEX_PASSWORD);
			if (value.RawValue == password)
			{
				return false;
			}

			value.RawValue = password;
			ModifiedFlag = true;
			return true;
		}

		#endregion


		#region -- change log -----------------------------------------------------------------

		public void OnUploadCompleted()
		{
			AddChangeLogEntry(ChangeLogAction.Upload);
		}

		public void OnDownloadCompleted()
		{
			_version++;
			AddChangeLogEntry(ChangeLogAction.Download);
		}

		private void AddChangeLogEntry(ChangeLogAction action)
		{
			_changeLog.Add(new ChangeLogEntry(action, _serialNo, _version, GetCRC()));
			ModifiedFlag = true;
			MainForm.OnChangeLogEntryAdded();
			MainForm.Log(string.Format(Resources.msgLogAdded, _changeLog.Count));
		}

		/// <summary>
		/// Time of the last download, DateTime.MinValue when there was none.
		/// </summary>
		public DateTime GetLastOfflineTimestamp()
		{
			ChangeLogEntry entry = _changeLog.LastOrDefault(item => item.Action == ChangeLogAction.Download);
			return entry != null ? entry.Timestamp : DateTime.MinValue;
		}

		#endregion


		#region -- saving -------------------------------------------------------------------------

		/// <summary>
		/// Only a validated project can be written, since the file holds the safe file.
		/// </summary>
		public override bool CanSave()
		{
			return Validate(validateOutput: false);
		}

		/// <summary>
		/// Writes the safe file of the last validation with this object's data members; see CanSave.
		/// </summary>
		public override bool Serialize(string filename)
		{
			_confirmedValues = new uint?[preConfigFile.SafeFileSize / 2];
			foreach (ParamValue value in _values)
			{
				_confirmedValues[value.Slot] = value.RawConfirmedValue;
			}
			_crypter.SaveToFile(filename, SerializeToBuffer());
			return true;
		}

		#endregion


		#region -- report ---------------------------------------------------------------------

		/// <summary>
		/// The report beside the project file, e.g. "plant.scf" and version 3 give "plant_v3.htm";
		/// null for an untitled project.
		/// </summary>
		public string GetPrintReportFilename(uint version)
		{
			if (string.IsNullOrEmpty(Filename))
			{
				return null;
			}
			return Path.Combine(Path.GetDirectoryName(Filename), Path.GetFileNameWithoutExtension(Filename) + "_v" + version + ".htm");
		}

		/// <summary>
		/// The project as an HTML page: module and target data, one table per safety function with
		/// its picture from the catalog, and the change log.
		/// </summary>
		public string GenerateHTML(string catalogPath)
		{
			var html = new StringBuilder();
			html.Append("<html><head><meta charset=\"utf-8\"><title>").Append(Encode(Resources.strAppName)).Append("</title></head><body>\n");
			html.Append("<h1>").Append(Encode(Resources.strAppName)).Append("</h1>\n<table>\n");
			AppendRow(html, "th", "Project", Filename ?? Resources.strUntitledDoc);
			AppendRow(html, "th", "Module", preConfigFile.name + " " + preConfigFile.version + " (code " + preConfigFile.code + ")");
			AppendRow(html, "th", "Serial number", _serialNo.ToString());
			AppendRow(html, "th", "Version", _version.ToString());
			AppendRow(html, "th", "CRC", GetCRC().ToString("X8"));
			AppendRow(html, "th", "Date", DateTime.Now.ToString());
			html.Append("</table>\n");

			foreach (SafetyFunction func in preConfigFile.safetyFunctions)
			{
				html.Append("<h2>").Append(Encode(func.name)).Append("</h2>\n");
				if (!string.IsNullOrEmpty(func.image))
				{
					string image = Path.Combine(catalogPath, Path.GetDirectoryName(preConfigFile.Filename), func.image);
					html.Append("<img src=\"").Append(Encode(new Uri(image).AbsoluteUri)).Append("\">\n");
				}
				html.Append("<table border=\"1\">\n");
				AppendRow(html, "th", "Index", "Sub", "Name", "Value", "Unit", "Default", "Min", "Max", "Confirmed");
				foreach (ParamValue v in GetAllValuesInFunction(func, false))
				{
					AppendRow(html, "td", v.Index, v.FormattedSubIdx, v.Name, v.Value, v.Um, v.DefVal, v.Min, v.Max, v.IsConfirmed ? "Yes" : "No");
				}
				html.Append("</table>\n");
			}

			html.Append("<h2>Change log</h2>\n<table border=\"1\">\n");
			AppendRow(html, "th", "Action", "Time", "Serial number", "User", "Machine", "Version", "CRC");
			foreach (ChangeLogEntry entry in _changeLog)
			{
				AppendRow(html, "td", entry.Action.ToString(), entry.Timestamp.ToString(), entry.SerialNo.ToString(), entry.UserName,
					entry.MachineName, entry.Version.ToString(), entry.CRC.ToString("X8"));
			}
			html.Append("</table>\n</body></html>\n");
			return html.ToString();
		}

		private static void AppendRow(StringBuilder html, string cellTag, params string[] cells)
		{
			html.Append("<tr>");
			foreach (string cell in cells)
			{
				html.Append('<').Append(cellTag).Append('>').Append(Encode(cell)).Append("</").Append(cellTag).Append('>');
			}
			html.Append("</tr>\n");
		}

		private static string Encode(string text)
		{
			return WebUtility.HtmlEncode(text);
		}

		#endregion
	}
}
