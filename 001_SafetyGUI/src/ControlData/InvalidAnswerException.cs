using System;

namespace ControlData {
    /// <summary>
    /// The device answered, but not as expected: CtrlWord names the telegram (0x40 = session
    /// initiation, 0 = no telegram), Received and Expected the values that differ.
    /// </summary>
    public class InvalidAnswerException : Exception {
        public InvalidAnswerException(string message, uint received, uint expected, uint ctrlWord)
            : base($"{message} (received 0x{received:X8}, expected 0x{expected:X8})") {
            Received = received;
            Expected = expected;
            CtrlWord = ctrlWord;
        }

        public uint Received { get; }

        public uint Expected { get; }

        public uint CtrlWord { get; }
    }
}
