namespace SafetyGUI {
    using System;
    using System.Xml.Serialization;
    using System.IO;


    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlRootAttribute("preConfigFile", Namespace="", IsNullable=false)]
    public class PreConfigFile {
        
        private string _filename;
        private string _fullFilename;

        private uint _crc;
        private int _crcObjectOffset;

        private uint _safeFileSize;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [System.Xml.Serialization.XmlArrayItemAttribute("safetyFunction", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public SafetyFunction[] safetyFunctions;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [System.Xml.Serialization.XmlArrayItemAttribute("par", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public ParamDefinition[] parameters;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [System.Xml.Serialization.XmlArrayItemAttribute("enum", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public ParamEnum[] enums;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string version;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string descr;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string group;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint code;

        public const uint OBJINDEX_CRC = 0x3EFF;
        public const uint OBJINDEX_PASSWORD = 0x3E27;

        public static PreConfigFile Load (string catalogBasedir, string filename) {
            PreConfigFile preConfigFile;
            string fullFilename = System.IO.Path.Combine(catalogBasedir, filename);
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(PreConfigFile));
            if (IsValidXMLExtension(filename)) {
                System.Xml.XmlReaderSettings xmlSettings = new System.Xml.XmlReaderSettings();
                xmlSettings.Schemas.Add("", System.IO.Path.Combine (catalogBasedir, "PreConfigFile.xsd"));
                xmlSettings.ValidationType = System.Xml.ValidationType.Schema;
                using(System.Xml.XmlReader reader = System.Xml.XmlReader.Create(fullFilename, xmlSettings)) {
                    preConfigFile = (PreConfigFile) xmlSerializer.Deserialize(reader);
                }
            }
            else if (IsValidPCFExtension(filename)) {
                using (MemoryStream memoryStream = new MemoryStream(FileHandling.FileSystem.ReadCryptedFile (fullFilename))) {
                    preConfigFile = (PreConfigFile) xmlSerializer.Deserialize(memoryStream);
                }
            } else {
                throw new ArgumentException("Invalid file specified", "filename");
            }
            preConfigFile.OnDeserialized();
            preConfigFile._filename = filename;
            preConfigFile._fullFilename = fullFilename;
            return preConfigFile;
        }

        public static bool IsValidExtension(string filename) {
            return IsValidXMLExtension (filename) || IsValidPCFExtension (filename);
        }

        public static bool IsValidXMLExtension(string filename) {
            return filename.EndsWith (Properties.Resources.strPreConfigFileExtensionXml, StringComparison.OrdinalIgnoreCase);
        }

        public static bool IsValidPCFExtension(string filename) {
            return filename.EndsWith (Properties.Resources.strPreConfigFileExtension, StringComparison.OrdinalIgnoreCase);
        }
        
        public string Filename {
            get {
                return _filename;
            }
        }

        public string FullFilename {
            get {
                return _fullFilename;
            }
        }

        void OnDeserialized() {
            /****************************
             *  Create dictionary for quick lookup of ParamEnum objects
             */
            System.Collections.Generic.Dictionary<int, ParamEnum> enumDict = System.Linq.Enumerable.ToDictionary(enums, item => item.id);
            System.Collections.Generic.Dictionary<int, SafetyFunction> functionDict = System.Linq.Enumerable.ToDictionary(safetyFunctions, item => item.id);

            _safeFileSize = 0;
            _crcObjectOffset = -1;
            foreach (ParamDefinition paramDef in parameters) {
                if (paramDef.enumIDSpecified) {
                    paramDef.ParamEnumElems = enumDict[paramDef.enumID].elem;
                }
                else if (paramDef.type == ParamType.bool_t) {
                    paramDef.ParamEnumElems = ParamEnumElem.s_boolEnumElems;
                }

                if (paramDef.functionIDSpecified) {
                    paramDef.ParentSafetyFunction = functionDict[paramDef.functionID];
                }

                /* If an array parameter has no subindices specified then set the subindex to 1. This makes it easier
                   to handle array parameters generically */
                if (paramDef.subindexes == 0 && paramDef.subindexesSpecified) {
                    paramDef.subindexesSpecified = false;
                }

                if (paramDef.subindexes == 0) {
                    paramDef.subindexes = 1;
                }

                /* Size of the SAFE64k file in uint words */
                _safeFileSize = Math.Max (_safeFileSize, paramDef.offsetInverted + paramDef.subindexes);
                
                /* Store the offset in the SAFE64k file where the CRC is placed */
                if (paramDef.index == OBJINDEX_CRC) {
                    _crcObjectOffset = (int) paramDef.offset;
                }

            }

            System.Diagnostics.Trace.Assert(_crcObjectOffset != -1, "CRCObject not found in PreConfigFile");

            _crc = CalcCRC();
        }

        public System.Collections.Generic.IReadOnlyList<ParamDefinition> AllParams {
            get { return parameters; }
        }

        uint CalcCRC() {
            uint crc = 0;
            foreach (ParamDefinition paramDef in parameters) {
                System.Diagnostics.Trace.Assert(paramDef.offset + _safeFileSize / 2 == paramDef.offsetInverted);
                if (paramDef.index != OBJINDEX_CRC) {
                    crc = Crypter.Crypter.crc32_e(paramDef.index, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.subindexes, crc);
                    crc = Crypter.Crypter.crc32_e((uint)paramDef.type, crc);
                    crc = Crypter.Crypter.crc32_e((uint)paramDef.access, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.min, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.max, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.defval, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.offset, crc);
                    crc = Crypter.Crypter.crc32_e(paramDef.offsetInverted, crc);
                }
            }
            return crc;
        }

        public uint CRC {
            get {
                return _crc;
            }            
        }

        public int CRCObjectOffset {
            get {
                return _crcObjectOffset;
            }
        }

        public uint SafeFileSize {
            get {
                return _safeFileSize;
            }
        }

        public bool CheckIdentity(uint hwCode, uint fwVersion) {
            /* DriveCode und code aus der Preconfig müssen auf jeden fall übereinstimmen */
            var fwVersionArray = BitConverter.GetBytes(fwVersion);
            byte fwMajor = fwVersionArray [3];
            byte fwMinor = fwVersionArray [2];

            string[] versionFragments = version.Split('.');
            System.Diagnostics.Trace.Assert (versionFragments.Length == 2, "version attribute in PreConfigFile must be \"major.minor\"");

            byte preConfigFileMajor = Byte.Parse(versionFragments [0]);
            byte preConfigFileMinor = Byte.Parse(versionFragments [1]);

            return hwCode == code && (fwMajor == preConfigFileMajor) && (fwMinor == preConfigFileMinor);
        }
    }
    
    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class SafetyFunction {
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int id;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name;
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string image;
    }
    
    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ParamEnum {
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("elem", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public ParamEnumElem[] elem;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int id;
    }
    
    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ParamDefinition : Crypter.IParamValidator {
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string descr;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string um;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint index;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint subindexes;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool subindexesSpecified;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ParamType type;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ParamAccess access;
        
        /// <summary>
        /// min, max and defval of the signed types hold the value's 32-bit two's complement.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint min;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint max;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint defval;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint offset;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint offsetInverted;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int enumID;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool enumIDSpecified;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int functionID;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool functionIDSpecified;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(CustomValidationType.none)]
        public CustomValidationType customValidation = CustomValidationType.none;

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public ParamEnumElem[] ParamEnumElems { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public SafetyFunction ParentSafetyFunction { get; set; }

        public bool IsSigned {
            get { return type == ParamType.int32_t || type == ParamType.int16_t || type == ParamType.int8_t; }
        }

        public Crypter.ValidateResult ValidateValue(uint val) {
            if (ParamEnumElems != null) {
                if (!Array.Exists(ParamEnumElems, elem => elem.value == val)) {
                    return Crypter.ValidateResult.invalidEnumElem;
                }
            }
            else if (IsSigned ? ((int)val < (int)min || (int)val > (int)max) : (val < min || val > max)) {
                return Crypter.ValidateResult.outOfRange;
            }

            if (customValidation == CustomValidationType.onlyEven && val % 2 != 0) {
                return Crypter.ValidateResult.mustBeEven;
            }
            if (customValidation == CustomValidationType.onlyOdd && val % 2 == 0) {
                return Crypter.ValidateResult.mustBeOdd;
            }
            return Crypter.ValidateResult.ok;
        }
    }
    
    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ParamEnumElem {
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint value;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name;

        /// <summary>
        /// The elements of every bool_t parameter.
        /// </summary>
        public static ParamEnumElem[] s_boolEnumElems = new ParamEnumElem[] {
            new ParamEnumElem { value = 0, name = "False" },
            new ParamEnumElem { value = 1, name = "True" },
        };
    }
}
