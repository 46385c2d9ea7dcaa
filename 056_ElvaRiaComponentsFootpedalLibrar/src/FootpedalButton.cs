/*
 * Wraps a button index, taken from its bit position (0–2) or 4 for none, and reports which
 * function it means. The base class reads 0 as rewind and 2 as fast-forward. The swap subclass
 * reverses those two, chosen through virtual dispatch of the Is* methods.
 */
namespace ElvaRia.Components.FootpedalLibrary {
    public class FootpedalButton {
        public static readonly int Rewind		= 0;
        public static readonly int StartStop	= 1;
        public static readonly int FastForward	= 2;
        public static readonly int Initial		= 4;

        /// <summary>
        /// Initial (4) lies outside the 0–2 button range, meaning no real button is active.
        /// </summary>
        public int value = Initial;

        public FootpedalButton() {
            this.value = Initial;
        }

        public FootpedalButton(int newValue) {
            this.value = newValue;
        }

        /// <summary>
        /// Compares only the index, so plain and swap buttons with equal indices match; Footpedal
        /// uses this to detect release of the active button.
        /// </summary>
        public override bool Equals(object obj) {
            return this.value == ((FootpedalButton)obj).value;
        }

        public virtual bool IsRewind() {
            return this.value == Rewind;
        }

        public virtual bool IsStartStop() {
            return this.value == StartStop;
        }

        public virtual bool IsFastForward() {
            return this.value == FastForward;
        }

        public virtual bool IsInitial() {
            return this.value == Initial;
        }
    }

    /// <summary>
    /// These static fields hide the base ones, so the overrides are what compare against the
    /// swapped indices.
    /// </summary>
    public class FootpedalButton_Swap : FootpedalButton {
        public static readonly int Rewind		= 2;
        public static readonly int StartStop	= 1;
        public static readonly int FastForward	= 0;
        public static readonly int Initial		= 4;

        public FootpedalButton_Swap(int newValue) {
            this.value = newValue;
        }

        public override bool IsRewind() {
            return this.value == Rewind;
        }

        public override bool IsStartStop() {
            return this.value == StartStop ;
        }

        public override bool IsFastForward() {
            return this.value == FastForward;
        }

        public override bool IsInitial() {
            return this.value == Initial;
        }
    }
}
