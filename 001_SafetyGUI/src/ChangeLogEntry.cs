/*
 * Holds one change-log event as a serializable, read-only record. The action, serial number,
 * version and CRC are passed in, while the local time, user name and machine name are captured
 * when the entry is created. The DataMember names fix the element names in the XML.
 */
using System;
using System.Runtime.Serialization;

namespace SafetyGUI
{
	[DataContract()]
	class ChangeLogEntry
	{
		/// <summary>
		/// On deserialization DataContractSerializer does not call this constructor, so loaded
		/// entries keep their stored time, user and machine.
		/// </summary>
		public ChangeLogEntry(ChangeLogAction action, uint serialNo, uint version, uint crc)
		{
			this.action = action;
			this.serialNo = serialNo;
			this.version = version;
			this.crc = crc;
			this.timestamp = DateTime.Now;
			this.userName = Environment.UserName;
			this.machineName = Environment.MachineName;
		}

		#region -- member variables -------------------------

		[DataMember(Name = "Action")] private ChangeLogAction action;
		/// <summary>
		/// Local time from DateTime.Now, not UTC.
		/// </summary>
		[DataMember(Name = "TimeStamp")] private DateTime timestamp;
		[DataMember(Name = "SerialNo")] private uint serialNo;
		[DataMember(Name = "UserName")] private string userName;
		[DataMember(Name = "MachineName")] private string machineName;
		[DataMember(Name = "Version")] private uint version;
		[DataMember(Name = "CRC")] private uint crc;

		#endregion

		#region -- public properties -------------------------

		public ChangeLogAction Action
		{
			get { return action; }
		}
		public DateTime Timestamp
		{
			get { return timestamp; }
		}
		public uint SerialNo
		{
			get { return serialNo; }
		}
		public string UserName
		{
			get { return userName; }
		}
		public string MachineName
		{
			get { return machineName; }
		}
		public uint Version
		{
			get { return version; }
		}
		public uint CRC
		{
			get { return crc; }
		}

		#endregion
	}
}
