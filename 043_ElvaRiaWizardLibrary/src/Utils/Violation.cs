using System.Collections.Generic;

namespace ElvaRia.Utils
{
    /// <summary>
    /// The failures found by a check or a run of actions: whether there is one, and their messages.
    /// </summary>
    public class Violation
    {
        public Violation()
        {
            Message = new List<string>();
        }

        public bool HasViolation { get; set; }

        public List<string> Message { get; private set; }

        /// <summary>
        /// Both operands are evaluated; the result has a violation when either has one, and the
        /// messages of both in order.
        /// </summary>
        public static Violation operator &(Violation left, Violation right)
        {
            var result = new Violation { HasViolation = left.HasViolation || right.HasViolation };
            result.Message.AddRange(left.Message);
            result.Message.AddRange(right.Message);
            return result;
        }
    }
}
