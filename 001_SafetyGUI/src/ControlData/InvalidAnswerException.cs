using System;

namespace ControlData {
    /// <summary>
    /// The device answered, but not as expected: CtrlWord names the telegram (0x40 = session
    /// initiation, 0 = no telegram); the message names the received and expected values.
    /// </summary>
    public class InvalidAnswerException : Exception {
        public InvalidAnswerException(string message, uint received, uint expected, uint ctrlWord)
            : base($"{message} (received 0x{received:X8}, expected 0x{expected:X8})") {
            CtrlWord = ctrlWord;
        }

        public uint CtrlWord { get; }
    }
}
