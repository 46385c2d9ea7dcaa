/*
 * Tracks one HID foot pedal by comparing each report with the last stored button mask. Every
 * changed bit raises a press or release through the shared FootpedalEvents handlers. The
 * constructor starts an asynchronous read, and each OnReport call re-arms it. Dispose marks the
 * pedal closed so OnReport returns without re-arming. The button queries read the stored mask
 * under a lock.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using HidLibrary;

namespace ElvaRia.Components.FootpedalLibrary
{
    public class Footpedal : IDisposable {
        /// <summary>
        /// Static, so one lock guards mask access for every Footpedal instance.
        /// </summary>
        private static readonly object lockTarget = new object();

        private int             _index;
        private HidDevice       _device;
        /// <summary>
        /// Masks 1, 2 and 4 hold rewind, start/stop and fast-forward; when swapped, mask 4 is read
        /// as rewind and mask 1 as fast-forward.
        /// </summary>
        private BitVector32     _bits = new BitVector32(0);
        private bool            _isClosed = true;

        /// <summary>
        /// Set by a press that starts with all pedals up. It returns to the Initial value when that
        /// same button is released.
        /// </summary>
        private FootpedalButton _activeButton;
        private bool            _swapped = false;
        public bool             Swapped
        {
            get { return _swapped; }
            set { _swapped = value; }
        }

        public Footpedal (int index, HidDevice device, bool leftRightSwap)
        {
            _index = index;
            _device = device;
            _device.ReadReport(OnReport);
            _isClosed = false;
			_swapped  = leftRightSwap;

            // NOTE: We just set up a new Footpedal. We don't have a known set of button pedals with a valid initial state, so we create a fake initial button pedal.
            this._activeButton = CreateFootpedalButton(FootpedalButton.Initial);
        }

        public void Dispose() {
            if (_device != null) {
                _device.Dispose();
                _isClosed = true;
            }
        }

        public bool RewindPressed() {
            lock (lockTarget) {
                return _swapped ? _bits[4] : _bits[1];
			}
        }

        public bool StartStopPressed() {
            lock (lockTarget) {
                return _bits[2];
			}
        }

        public bool FastForwardPressed() {
            lock (lockTarget) {
                return _swapped ? _bits[1] : _bits[4];
            }
        }

        private void SetBits(BitVector32 bits) {
            lock (lockTarget) {
                _bits = bits;
            }
        }

        public FootpedalButton GetActiveFootPedalButton() {
            return this._activeButton;
        }

        private void OnReport(HidReport report) {
            if (_isClosed)
                return;

            // Reports longer than two bytes, or with a nonzero second byte, are skipped, but
            // reading is still re-armed.
            if ((report.Data.Count() > 2) || (report.Data[1] != 0)) {
                _device.ReadReport(OnReport);
                return;
            }

            var newBits  = new BitVector32((int)report.Data[0]);
            // XOR keeps only changed bits: old 1 and new 3 give 2, so only start/stop (i = 1) is
            // handled.
            var difBits  = new BitVector32(newBits.Data ^ _bits.Data);
            var oldBits  = _bits;

            const int BUTTON_COUNT = 3;
            for (var i = 0; i < BUTTON_COUNT; i++) {
                FootpedalButton button = CreateFootpedalButton(i);
                // Index i maps to mask 2^i: 0→1, 1→2, 2→4.
                int value = (int)Math.Pow(2, i);
                if (difBits[value]) {
                    if (oldBits[value]) {
                        // currentButton (i) is being released...
                        if (FootpedalEvents._buttonRelease != null) {
                            FootpedalEvents._buttonRelease(this, new FootpedalEventArgs(_index, button));
                        }
                        // The mask is stored after the release event, so handlers still see the
                        // button as down.
                        this.SetBits(newBits);
                        if (this._activeButton.Equals(button)) {
                            button.value = FootpedalButton.Initial;
                            this._activeButton = button;
                        }
                        
                    }
                    else {
                        // a new button (i) being pressed...
                        if (!this.FastForwardPressed() && !this.RewindPressed() && !this.StartStopPressed()){ 
                            this._activeButton = button;
                        }
                        this.SetBits(newBits);
                        if (FootpedalEvents._buttonPress != null) {
                            FootpedalEvents._buttonPress(this, new FootpedalEventArgs(_index, button)); 
                        }
                    }
                }
            }
            
            _device.ReadReport(OnReport);
        }

        /// <summary>
        /// Swapped pedals get FootpedalButton_Swap, which reads indices 0 and 2 in reverse.
        /// </summary>
        private FootpedalButton CreateFootpedalButton(int buttonValue) {
            if (!_swapped)
                return new FootpedalButton(buttonValue);
            else
                return new FootpedalButton_Swap(buttonValue); 
        }
    }
}
