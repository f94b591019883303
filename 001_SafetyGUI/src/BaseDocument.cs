/*
 * Tracks a document's file name and unsaved-changes flag, keeps the main form's title in step with
 * both, and saves or loads the document as XML through DataContractSerializer. Saving runs from
 * SaveModified to Save to SaveAs: each path asks CanSave, calls OnBeforeSave, then Serialize, and
 * clears the flag and refreshes the title only on success. Loading goes through Deserialize or
 * DeserializeFromBuffer, which end in AfterDeserialized. The serializer does not run the
 * constructor, and the fields here carry no DataMember, so the form, name and flag must be
 * restored by hand. Subclasses hook in through CanSave, OnBeforeSave and Serialize.
 */
using System.Diagnostics;
using System.IO;
using System.Runtime.Serialization;
using System.Windows.Forms;
using System.Xml;

namespace SafetyGUI
{
	// ------------------------------------------------------------------------
	// manages modified flag, filenames & title updates

	[DataContract()]
	class BaseDocument
	{
		#region -- member variables -------------------------------------------------------

		/// <summary>
		/// None of these three fields is marked DataMember, so none is written to the file;
		/// AfterDeserialized sets them after loading.
		/// </summary>
		private IMainForm _mainForm;
		private string _filename;
		private bool _modifiedFlag;

		#endregion


		#region -- constructor --------------------------------------------------------

		/// <summary>
		/// The form must be non-null because every title update goes through it; the title is shown
		/// at once with no filename and an unmodified state.
		/// </summary>
		public BaseDocument(IMainForm mainForm)
		{
			Trace.Assert(mainForm != null);
			this._mainForm = mainForm;
			UpdateMainFormTitle();
		}

		#endregion


		#region -- document properties and methods --------------------------------------------

		public bool ModifiedFlag
		{
			get { return _modifiedFlag; }
			set
			{
				// The title is refreshed only when the value actually changes, so setting the same
				// value again does nothing.
				if (value != _modifiedFlag)
				{
					_modifiedFlag = value;
					UpdateMainFormTitle();
				}
			}
		}

		/// <summary>
		/// Null until the document has been saved or loaded; Save uses an empty value to decide
		/// whether to prompt for a name.
		/// </summary>
		public string Filename
		{
			get { return _filename; }
		}

		public IMainForm MainForm
		{
			get { return _mainForm; }
		}

		/// <summary>
		/// Returns true when the caller may go on: nothing is unsaved, the user chose No, or the
		/// user chose Yes and the save succeeded. Cancel or a failed save returns false.
		/// </summary>
		public bool SaveModified()
		{
			bool returnValue;

			if (_modifiedFlag)
			{
				string filename;
				if (!string.IsNullOrEmpty(_filename))
				{
					filename = Path.GetFileName(_filename);
				}

				else
				{
					filename = Properties.Resources.strUntitledDoc;
				}

				DialogResult dialogResult = MessageBox.Show(string.Format(Properties.Resources.msgDocSaveChanges, filename), null,
					MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

				if (dialogResult == DialogResult.Yes)
				{
					returnValue = Save();
				}
				else if (dialogResult == DialogResult.No)
				{
					returnValue = true;
				}
				else
				{
					returnValue = false;
				}
			}

			else
			{
				returnValue = true;
			}

			return returnValue;
		}

		public bool Save()
		{
			bool serialized = false;

			// With no filename yet, this falls through to SaveAs, which prompts; otherwise it
			// writes to the known path.
			if (string.IsNullOrEmpty(_filename))
			{
				serialized = SaveAs();
			}

			else if (CanSave())
			{
				OnBeforeSave();
				serialized = Serialize(_filename);

				if (serialized)
				{
					// The field is set directly rather than through ModifiedFlag, so the title is
					// refreshed explicitly.
					_modifiedFlag = false;
					UpdateMainFormTitle();
				}
			}

			return serialized;
		}

		public bool SaveAs()
		{
			bool serialized = false;

			if (CanSave())
			{
				string filename = PromptForFilename(false);

				// An empty name from the dialog, as when no file was chosen, leaves the name and
				// flag unchanged and returns false.
				if (!string.IsNullOrEmpty(filename))
				{
					OnBeforeSave();
					serialized = Serialize(filename);

					if (serialized)
					{
						// The new name is stored only after a successful write.
						_filename = filename;
						_modifiedFlag = false;
						UpdateMainFormTitle();

						_mainForm.AddFilenameToMRU(filename);
					}
				}
			}

			return serialized;
		}

		public virtual bool CanSave() { return true; }

		#endregion


		#region -- private and protected methods ---------------------------------

		protected virtual void OnBeforeSave() { }

		/// <summary>
		/// Writes the object graph of the runtime type, so a subclass's DataMember fields are
		/// included, as tab-indented XML. It returns true whenever no exception is thrown; I/O
		/// errors reach the caller.
		/// </summary>
		public virtual bool Serialize(string filename)
		{
			var serializer = new DataContractSerializer(GetType());
			var settings = new XmlWriterSettings { Indent = true, IndentChars = "\t" };

			using (XmlWriter writer = XmlWriter.Create(filename, settings))
			{
				serializer.WriteObject(writer, this);
			}

			return true;
		}

		/// <summary>
		/// Same as Serialize but into memory and without indentation, giving bytes that
		/// DeserializeFromBuffer can read back.
		/// </summary>
		protected byte[] SerializeToBuffer()
		{
			DataContractSerializer serializer = new DataContractSerializer(GetType());

			byte[] buf;
			using (var stream = new MemoryStream())
			{
				serializer.WriteObject(stream, this);
				buf = stream.ToArray();
			}

			return buf;
		}

		/// <summary>
		/// T must match the type the file was written with, or the cast fails.
		/// </summary>
		public static T Deserialize<T>(string filename, IMainForm mainForm) where T : BaseDocument
		{
			DataContractSerializer serializer = new DataContractSerializer(typeof(T));

			T doc;
			using (Stream stream = File.OpenRead(filename))
			{
				doc = (T)serializer.ReadObject(stream);
			}

			doc.AfterDeserialized(filename, mainForm);
			return doc;
		}

		/// <summary>
		/// The filename passed in becomes the document's name even though the data comes from the
		/// buffer.
		/// </summary>
		public static T DeserializeFromBuffer<T>(byte[] buf, string filename, IMainForm mainForm) where T : BaseDocument
		{
			DataContractSerializer serializer = new DataContractSerializer(typeof(T));

			T doc;
			using (MemoryStream stream = new MemoryStream(buf))
			{
				doc = (T)serializer.ReadObject(stream);
			}

			doc.AfterDeserialized(filename, mainForm);
			return doc;
		}

		protected void AfterDeserialized(string filename, IMainForm mainForm)
		{
			_modifiedFlag = false;
			_mainForm = mainForm;
			_filename = filename;

			UpdateMainFormTitle();
			_mainForm.AddFilenameToMRU(filename);
		}

		private void UpdateMainFormTitle()
		{
			Trace.Assert(_mainForm != null);
			_mainForm.UpdateTitle(_filename, _modifiedFlag);
		}

		#endregion


		#region -- public methods --------------------------------------------------

		/// <summary>
		/// True shows an OpenFileDialog, false a SaveFileDialog, both filtered to the document
		/// extension. FileName comes back empty when no file was chosen, which callers test for.
		/// </summary>
		public static string PromptForFilename(bool open)
		{
			string filename;
			if (open)
			{
				using (var dlg = new OpenFileDialog())
				{
					dlg.Filter = Properties.Resources.strDocFilenameFilter;
					dlg.DefaultExt = Properties.Resources.strDocExtension;

					dlg.ShowDialog();
					filename = dlg.FileName;
				}
			}

			else
			{
				using (var dlg = new SaveFileDialog())
				{
					dlg.Filter = Properties.Resources.strDocFilenameFilter;
					dlg.DefaultExt = Properties.Resources.strDocExtension;

					dlg.ShowDialog();
					filename = dlg.FileName;
				}
			}

			return filename;
		}

		#endregion
	}
}
