/*
 * Volume control made of a mute button and an anchor button that slides over a scale image.
 * Assigning IAudioView.DataController hooks the controller's DataModelChanged event, and each
 * model change re-hooks the current AudioModel's VolumeChanged and MuteStatusChanged events. Those
 * model events store the values in blMute and dblVolume and redraw the mute image and the anchor
 * position. User input (mute clicks, Left and Right arrow keys, and dragging the anchor) only
 * calls ChangeMuteStatus or ChangeVolume on the controller. The display moves only when the
 * model's events come back.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;
namespace ElvaRia.PlayerComponent {
    [System.ComponentModel.DesignTimeVisibleAttribute(false)]
    public class VolumeIndicator : UserControl, IAudioView {
        private const bool DEFAULT_MUTE_STATUS = false;
        /// <summary>
        /// Starting volume before any model event arrives, and the value ResetStatus requests.
        /// </summary>
        private const double DEFAULT_VOLUME_LEVEL = 0.5;
        /// <summary>
        /// Step per arrow key press, so 20 presses cover the whole 0..1 range.
        /// </summary>
        private const double VOLUME_CHANGE_RATE = 0.05;
        /// <summary>
        /// Current controller; it is null until a view owner assigns one, and every input handler
        /// checks it before use.
        /// </summary>
        private IAudioController audioController;
        /// <summary>
        /// The model the handlers were added to; they are removed from it even after the controller
        /// has moved on to another model.
        /// </summary>
        private Model.AudioModel hookedAudioModel;
        /// <summary>
        /// The three images are loaded once by the static constructor and shared by all instances.
        /// </summary>
        private static Image muteImage;
        private static Image normalImage;
        private static Image volumeScaleImage;
        /// <summary>
        /// Guards against re-entry: while DataModel_MuteStatusChanged runs, another
        /// MuteStatusChanged event is ignored.
        /// </summary>
        private int intMuteUpdateLock;
        /// <summary>
        /// Same guard for DataModel_VolumeChanged. It is separate from the mute lock, so the
        /// ChangeMuteStatus call made inside the volume handler can still be handled.
        /// </summary>
        private int intVolumeUpdateLock;
        /// <summary>
        /// Last mute flag and volume received from the model, or the defaults until then; they
        /// drive the drawing methods.
        /// </summary>
        private bool blMute;
        private double dblVolume;
        private System.ComponentModel.IContainer components;
        private PictureBox picVolumeScale;
        private ImageButton btnVolumeMute;
        private ImageButton btnVolumeAnchor;
        /// <summary>
        /// The order matters: unhook the old controller, store the new one, hook it, then call the
        /// model-changed handler directly so model events are rebound at once. Assigning null
        /// unhooks both the old controller and the hooked model.
        /// </summary>
        IAudioController IAudioView.DataController {
            get {
                return audioController;
            }
            set {
                this.UnregisterAudioControllerEvent();
                audioController = value;
                this.RegisterAudioControllerEvent();
                audioController_AudioModelChanged(this, EventArgs.Empty);
            }
        }
        private void RegisterAudioControllerEvent() {
            try {
                if (audioController == null) {
                    return;
                }
                audioController.DataModelChanged += new EventHandler(audioController_AudioModelChanged);
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch (Exception) {
            }
        }
        private void UnregisterAudioControllerEvent() {
            try {
                if (audioController == null) {
                    return;
                }
                // Removal works with a new delegate because delegates with the same target and
                // method compare equal.
                audioController.DataModelChanged -= new EventHandler(audioController_AudioModelChanged);
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch (Exception) {
            }
        }
        /// <summary>
        /// Unhooking before hooking keeps exactly one subscription even when the model is
        /// unchanged, so each event does not reach the handlers twice.
        /// </summary>
        private void audioController_AudioModelChanged(object sender, EventArgs e) {
            this.UnregisterAudioModelEvent();
            this.RegisterAudioModelEvent();
        }
        private void RegisterAudioModelEvent() {
            try {
                if ((audioController == null) || (audioController.DataModel == null)) {
                    return;
                }
                audioController.DataModel.MuteStatusChanged += new EventHandler<PlayerMuteStatusChangedEventArgs>(DataModel_MuteStatusChanged);
                audioController.DataModel.VolumeChanged += new EventHandler<AudioVolumeChangedEventArgs>(DataModel_VolumeChanged);
                // Recorded only after both subscriptions succeed; UnregisterAudioModelEvent does
                // not clear it afterwards.
                hookedAudioModel = audioController.DataModel;
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch (Exception) {
            }
        }
        private void UnregisterAudioModelEvent() {
            try {
                if (hookedAudioModel == null) {
                    return;
                }
                hookedAudioModel.MuteStatusChanged -= new EventHandler<PlayerMuteStatusChangedEventArgs>(DataModel_MuteStatusChanged);
                hookedAudioModel.VolumeChanged -= new EventHandler<AudioVolumeChangedEventArgs>(DataModel_VolumeChanged);
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch (Exception) {
            }
        }
        /// <summary>
        /// Clamps the incoming volume to 0..1 and writes the clamped value back into the event
        /// args, so an out-of-range request such as 1.05 is drawn as 1.
        /// </summary>
        private void DataModel_VolumeChanged(object sender, AudioVolumeChangedEventArgs e) {
            if (Interlocked.CompareExchange(ref intVolumeUpdateLock, 1, 0) == 0) {
                try {
                    if (e.Volume < 0) {
                        e.Volume = 0;
                    }
                    if (e.Volume > 1) {
                        e.Volume = 1;
                    }
                    // Compared with the previous value before it is replaced: a rise (0.30 to
                    // 0.35, for example) asks the controller to unmute, while a fall leaves the
                    // mute state alone.
                    if (e.Volume > dblVolume) {
                        audioController.ChangeMuteStatus(false);
                    }
                    // Redraws only on a real change, which skips the anchor move when the event
                    // repeats the stored value.
                    if (e.Volume != dblVolume) {
                        dblVolume = e.Volume;
                        UpdateVolumeUI();
                    }
                } catch (System.Threading.ThreadAbortException) {
                    throw;
                } catch(Exception) {
                } finally {
                    Interlocked.Exchange(ref intVolumeUpdateLock, 0);
                }
            }
        }
        /// <summary>
        /// Copies the model's flag and swaps the button image; no controller call is made here.
        /// </summary>
        private void DataModel_MuteStatusChanged(object sender, PlayerMuteStatusChangedEventArgs e) {
            if (Interlocked.CompareExchange(ref intMuteUpdateLock, 1, 0) == 0) {
                try {
                    blMute = e.Mute;
                    UpdateMuteScaleUI();
                } catch (System.Threading.ThreadAbortException) {
                    throw;
                } catch(Exception) {
                } finally {
                    Interlocked.Exchange(ref intMuteUpdateLock, 0);
                }
            }
        }
        /// <summary>
        /// Loads the shared images from the component's resources before the first instance is
        /// built.
        /// </summary>
        static VolumeIndicator() {
            VolumeIndicator.muteImage = global::ElvaRia.PlayerComponent.Resources.PlaybackControlImages.VolumeMuteTransparent;
            VolumeIndicator.normalImage = global::ElvaRia.PlayerComponent.Resources.PlaybackControlImages.VolumeNormalTransparent;
            VolumeIndicator.volumeScaleImage = global::ElvaRia.PlayerComponent.Resources.PlaybackControlImages.VolumeScaleTransparent;
        }
        /// <summary>
        /// Starts with both locks free, unmuted and at the default volume; the real values arrive
        /// once a controller and model are assigned.
        /// </summary>
        public VolumeIndicator() {
            InitializeComponent();
            intMuteUpdateLock = 0;
            intVolumeUpdateLock = 0;
            blMute = DEFAULT_MUTE_STATUS;
            dblVolume = DEFAULT_VOLUME_LEVEL;
            this.picVolumeScale.Image = VolumeIndicator.volumeScaleImage;
            this.InitializeVolumeAnchorUi();
        }
        private void InitializeVolumeAnchorUi() {
            this.btnVolumeAnchor.BackColor = UiColors.VolumeIndicator;
            this.btnVolumeAnchor.FlatAppearance.BorderColor = UiColors.VolumeIndicator;
            this.btnVolumeAnchor.FlatAppearance.MouseDownBackColor = UiColors.VolumeIndicatorActive;
            this.btnVolumeAnchor.FlatAppearance.MouseOverBackColor = UiColors.VolumeIndicator;
        }
        /// <summary>
        /// Draws the current state when the control loads: the defaults, or values a model already
        /// sent. Errors are ignored here.
        /// </summary>
        private void VolumeIndicator_Load(object sender, EventArgs e) {
            try {
                this.UpdateMuteScaleUI();
                this.UpdateVolumeUI();
            } catch(Exception) {
            }
        }
        /// <summary>
        /// Toggles from the model's Mute value rather than blMute, so the request matches the
        /// controller's current state.
        /// </summary>
        private void btnVolumeMute_Click(object sender, EventArgs e) {
            try {
                if ((audioController == null) || (audioController.DataModel == null)) {
                    return;
                }
                audioController.ChangeMuteStatus(!(audioController.DataModel.Mute));
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch (Exception) {
            }
        }
        /// <summary>
        /// Adds or subtracts 0.05 from the model's volume without clamping, so 1.0 plus a step
        /// sends 1.05. Setting IsInputKey makes the arrow keys reach the button as input instead of
        /// moving focus.
        /// </summary>
        private void btnVolumeAnchor_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e) {
            try {
                if ((audioController == null) || (audioController.DataModel == null)) {
                    return;
                }
                if (e.KeyCode == Keys.Left) {
                    audioController.ChangeVolume(audioController.DataModel.Volume - VOLUME_CHANGE_RATE);
                    e.IsInputKey = true;
                } else if (e.KeyCode == Keys.Right) {
                    audioController.ChangeVolume(audioController.DataModel.Volume + VOLUME_CHANGE_RATE);
                    e.IsInputKey = true;
                }
            } catch(Exception) {
            }
        }
        /// <summary>
        /// Maps the pointer's horizontal screen position to a volume while the left or right button
        /// is held. Example: 20 px right of the scale's left edge on the 49 px scale gives 20/49,
        /// about 0.41. Positions left of the scale give 0, and positions past its right end give 1.
        /// </summary>
        private void btnVolumeAnchor_MouseMove(object sender, MouseEventArgs e) {
            int intNewVolume = 0;
            Point anchorScreenPt = new Point();
            Point scaleScreenPt = new Point();
            try {
                if ((audioController == null) || (audioController.DataModel == null)) {
                    return;
                }
                // Bitwise test, so either button held (or both) counts as a drag.
                if ((e.Button & (MouseButtons.Left | MouseButtons.Right)) > 0) {
                    anchorScreenPt = btnVolumeAnchor.PointToScreen(e.Location);
                    scaleScreenPt = this.PointToScreen(picVolumeScale.Location);
                    intNewVolume = anchorScreenPt.X - scaleScreenPt.X;
                    if (intNewVolume < 0) {
                        intNewVolume = 0;
                    } else if (intNewVolume > picVolumeScale.Width) {
                        intNewVolume = picVolumeScale.Width;
                    }
                    audioController.ChangeVolume((intNewVolume * 1.0) / picVolumeScale.Width);
                }
            } catch(Exception) {
            }
        }
        /// <summary>
        /// Requests the default volume first, then unmute; the display follows through the model
        /// events.
        /// </summary>
        public virtual void ResetStatus() {
            try {
                if (audioController == null) {
                    return;
                }
                audioController.ChangeVolume(DEFAULT_VOLUME_LEVEL);
                audioController.ChangeMuteStatus(DEFAULT_MUTE_STATUS);
            } catch (System.Threading.ThreadAbortException) {
                throw;
            } catch(Exception) {
            }
        }
        private void UpdateMuteScaleUI() {
            if (blMute) {
                UiUtil.UpdateImage(btnVolumeMute, muteImage);
            } else {
                UiUtil.UpdateImage(btnVolumeMute, normalImage);
            }
        }
        private void UpdateVolumeUI() {
            // Places the anchor's center at the volume point on the scale. Example: Left 32, Width
            // 49 and volume 0.5 give 56.5, which rounds to the even 56; half the 8 px anchor width
            // moves it to 52.
            int intNewLeft = (int)Math.Round(picVolumeScale.Left + picVolumeScale.Width * dblVolume, 0);
            UiUtil.UpdateLeftPosition(btnVolumeAnchor, intNewLeft - btnVolumeAnchor.Width / 2);
        }
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Designer layout. The 49 px scale starting at x=32 sets the range that the drag and
        /// anchor-position math use, and the click, mouse-move, key and Load handlers are attached
        /// here.
        /// </summary>
        private void InitializeComponent() {
            this.picVolumeScale = new PictureBox();
            this.btnVolumeAnchor = new ImageButton();
            this.btnVolumeMute = new ImageButton();
            ((System.ComponentModel.ISupportInitialize)(this.picVolumeScale)).BeginInit();
            this.SuspendLayout();
            // picVolumeScale
            this.picVolumeScale.BackColor = Color.Transparent;
            this.picVolumeScale.InitialImage = null;
            this.picVolumeScale.Location = new Point(32, 6);
            this.picVolumeScale.Name = "picVolumeScale";
            this.picVolumeScale.Size = new Size(49, 16);
            this.picVolumeScale.TabIndex = 3;
            this.picVolumeScale.TabStop = false;
            // btnVolumeAnchor
            this.btnVolumeAnchor.FlatAppearance.BorderSize = 0;
            this.btnVolumeAnchor.FlatStyle = FlatStyle.Flat;
            this.btnVolumeAnchor.Location = new Point(49, 3);
            this.btnVolumeAnchor.Name = "btnVolumeAnchor";
            this.btnVolumeAnchor.Size = new Size(8, 22);
            this.btnVolumeAnchor.TabIndex = 4;
            this.btnVolumeAnchor.UseVisualStyleBackColor = false;
            this.btnVolumeAnchor.MouseMove += new MouseEventHandler(this.btnVolumeAnchor_MouseMove);
            this.btnVolumeAnchor.PreviewKeyDown += new PreviewKeyDownEventHandler(this.btnVolumeAnchor_PreviewKeyDown);
            // btnVolumeMute
            this.btnVolumeMute.FlatAppearance.BorderSize = 0;
            this.btnVolumeMute.FlatStyle = FlatStyle.Flat;
            this.btnVolumeMute.Location = new Point(3, 3);
            this.btnVolumeMute.Name = "btnVolumeMute";
            this.btnVolumeMute.Size = new Size(22, 22);
            this.btnVolumeMute.TabIndex = 2;
            this.btnVolumeMute.UseVisualStyleBackColor = true;
            this.btnVolumeMute.Click += new EventHandler(this.btnVolumeMute_Click);
            // VolumeIndicator
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.btnVolumeAnchor);
            this.Controls.Add(this.picVolumeScale);
            this.Controls.Add(this.btnVolumeMute);
            this.Name = "VolumeIndicator";
            this.Size = new Size(84, 29);
            this.Load += new EventHandler(this.VolumeIndicator_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picVolumeScale)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
