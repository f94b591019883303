using System;
using System.ComponentModel;
using SafetyGUI.Properties;

namespace SafetyGUI
{
	/// <summary>
	/// The value of one parameter subindex: one slot of the safe file and one row of the parameter grid,
	/// which a changed value repaints.
	/// </summary>
	public class ParamValue : INotifyPropertyChanged
	{
		private readonly Project _project;

		internal ParamValue(Project project, ParamDefinition paramDef, uint subindex, uint rawValue)
		{
			_project = project;
			ParamDef = paramDef;
			Subindex = subindex;
			RawValue = rawValue;
		}

		public event PropertyChangedEventHandler PropertyChanged;

		public ParamDefinition ParamDef { get; }

		internal uint Subindex { get; }

		/// <summary>
		/// Position of the value in the plain half of the safe file.
		/// </summary>
		internal int Slot
		{
			get { return (int)(ParamDef.offset + Subindex); }
		}

		internal uint RawValue { get; set; }

		/// <summary>
		/// The value the user confirmed; null when none was.
		/// </summary>
		internal uint? RawConfirmedValue { get; set; }

		public string Index
		{
			get { return string.Format(Resources.strFormatHexGeneric, ParamDef.index); }
		}

		public string FormattedSubIdx
		{
			get { return ParamDef.subindexesSpecified ? Subindex.ToString() : ""; }
		}

		public string Name
		{
			get { return ParamDef.name; }
		}

		/// <summary>
		/// Enum and bool values show as their element names; a new value also takes a number.
		/// </summary>
		public string Value
		{
			get { return Format(RawValue); }
			set
			{
				uint rawValue = Parse(value);
				if (rawValue != RawValue)
				{
					RawValue = rawValue;
					_project.ModifiedFlag = true;
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Value)));
				}
			}
		}

		public string ConfirmedValue
		{
			get { return RawConfirmedValue.HasValue ? Format(RawConfirmedValue.Value) : ""; }
		}

		/// <summary>
		/// A value is confirmed only while it equals the value the user confirmed.
		/// </summary>
		public bool IsConfirmed
		{
			get { return RawConfirmedValue == RawValue; }
			set
			{
				if (value != IsConfirmed)
				{
					RawConfirmedValue = value ? RawValue : (uint?)null;
					_project.ModifiedFlag = true;
				}
			}
		}

		public string Um
		{
			get { return ParamDef.um; }
		}

		public string DefVal
		{
			get { return Format(ParamDef.defval); }
		}

		public string Min
		{
			get { return Format(ParamDef.min); }
		}

		public string Max
		{
			get { return Format(ParamDef.max); }
		}

		public string Descr
		{
			get { return ParamDef.descr; }
		}

		private string Format(uint rawValue)
		{
			if (ParamDef.ParamEnumElems != null)
			{
				ParamEnumElem elem = Array.Find(ParamDef.ParamEnumElems, item => item.value == rawValue);
				if (elem != null)
				{
					return elem.name;
				}
			}
			return ParamDef.IsSigned ? ((int)rawValue).ToString() : rawValue.ToString();
		}

		private uint Parse(string text)
		{
			text = (text ?? "").Trim();
			if (ParamDef.ParamEnumElems != null)
			{
				ParamEnumElem elem = Array.Find(ParamDef.ParamEnumElems, item => string.Equals(item.name, text, StringComparison.OrdinalIgnoreCase));
				if (elem != null)
				{
					return elem.value;
				}
			}

			int signedValue;
			uint rawValue;
			if (ParamDef.IsSigned && int.TryParse(text, out signedValue))
			{
				return (uint)signedValue;
			}
			if (!ParamDef.IsSigned && uint.TryParse(text, out rawValue))
			{
				return rawValue;
			}
			throw new FormatException(string.Format(Resources.msgInvalidValue, Name));
		}
	}
}
