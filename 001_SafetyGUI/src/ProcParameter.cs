/*
 * Declares three serializable enums that describe a parameter: its access mode, its C-style
 * integer or boolean type, and an optional even/odd value check.
 */
using System;
using System.Windows.Forms;

namespace SafetyGUI
{
    using SafetyGUI.Properties;

    [Serializable, System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    public enum ParamAccess
    {
        NO,
        /// <remarks/>
        RO,
        /// <remarks/>
        WO,
        /// <remarks/>
        RW,
    }
    /// <summary>
    /// Each member is a distinct power of two, so no two types share a bit, and no member is zero.
    /// </summary>
    [Serializable, System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    public enum ParamType
    {
        /// <remarks/>
        uint32_t = 1,
        /// <remarks/>
        int32_t = 2,
        /// <remarks/>
        uint16_t = 4,
        /// <remarks/>
        int16_t = 8,
        /// <remarks/>
        uint8_t = 16,
        /// <remarks/>
        int8_t = 32,
        /// <remarks/>
        bool_t = 64,
    }

    [Serializable, System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    public enum CustomValidationType
    {
        /// <summary>
        /// Being first, none has value zero, the default for an unset field.
        /// </summary>
        none,
        /// <remarks/>
        onlyEven,
        /// <remarks/>
        onlyOdd,
    }

}
