/*
 * Drives pan, tilt and zoom of a camera through the IAMCameraControl object handed to SetFilter,
 * exposing positions and speeds as floats that GetRangeSingle and GetRangeInteger map to and from
 * the device ranges read in Connect. When Connect finds the relative speed properties, PanTilt and
 * Zoom write speeds straight to the device. Otherwise they record the command in m_MoveState and
 * start a background thread that nudges the absolute positions every 30 ms until the command turns
 * to Halt. SetFilter must come before Connect, and the ranges stay disabled until Connect runs;
 * GetPosition and SetPosition call m_Control with no null check.
 */
using System;
using System.Threading;
using PTZProvider;

namespace UVCPTZProvider
{
    [PTZProviderAttribute("UVC PTZ", "", "")]
    public class UVCPTZProvider : IPTZProvider2
    {
        private bool m_Connected;
        /// <summary>
        /// Null until SetFilter receives an object implementing IAMCameraControl; Connect throws
        /// while it is null.
        /// </summary>
        private IAMCameraControl m_Control;
        /// <summary>
        /// Absolute ranges for zoom, pan and tilt, then the relative speed ranges; each starts
        /// disabled and is enabled only by a successful GetRange in Connect.
        /// </summary>
        private RangeValue m_ZoomRange;
        private RangeValue m_PanRange;
        private RangeValue m_TiltRange;
        private RangeValue m_PanSpeedRange;
        private RangeValue m_TiltSpeedRange;
        private RangeValue m_ZoomSpeedRange;
        private Thread m_MoveThread;
        /// <summary>
        /// Checked by the move thread on each pass and before it restarts itself; while false the
        /// thread runs until it goes idle.
        /// </summary>
        private bool m_MoveThreadExit;
        /// <summary>
        /// Latest command and speeds, written by PanTilt, Zoom and Disconnect and read by the move
        /// thread on every pass without locking.
        /// </summary>
        private MoveState m_MoveState;
        /// <summary>
        /// Held by the move thread for its whole loop, so TryEnter in _StartMoveThread fails and
        /// starts no second thread while one is running.
        /// </summary>
        private Object m_MoveRunning;

        public UVCPTZProvider()
        {
            m_Connected = false;
            m_ZoomRange = new RangeValue();
            m_PanRange = new RangeValue();
            m_TiltRange = new RangeValue();
            m_PanSpeedRange = new RangeValue();
            m_TiltSpeedRange = new RangeValue();
            m_ZoomSpeedRange = new RangeValue();
            m_MoveThreadExit = false;
            m_MoveState = new MoveState();
            m_MoveRunning = new Object();
        }

        /// <summary>
        /// Starts a move thread only if m_MoveRunning can be taken at once; if a thread is already
        /// in its loop the call does nothing, since that thread picks up the new m_MoveState. The
        /// lock is released right after Start so the new thread can take it.
        /// </summary>
        private void _StartMoveThread()
        {
            if (System.Threading.Monitor.TryEnter(m_MoveRunning))
            {
                try
                {
                    m_MoveThread = new System.Threading.Thread(_MoveThread);
                    m_MoveThread.IsBackground = true;
                    m_MoveThread.Start();
                }
                finally
                {
                    System.Threading.Monitor.Exit(m_MoveRunning);
                }
            }
        }

        /// <summary>
        /// Moves one axis by one tick. An int.MaxValue in currentPosition means the position is
        /// unknown, so it is first read from the device and then cached by the caller through the
        /// ref.
        /// </summary>
        private void _MoveProperty(CameraControlProperty p, RangeValue r, ref int currentPosition, float speed, bool negative)
        {
            if (currentPosition == int.MaxValue)
            {
                CameraControlFlags unused = CameraControlFlags.Manual;
                m_Control.Get(p, out currentPosition, out unused);
            }

            if (currentPosition != int.MaxValue)
            {
                // The step is speed percent of the range's step count, at least Stepping, negated
                // when negative, then clamped to Min..Max. For Min -180, Max 180, Stepping 1 and
                // speed 1.0, stepCount is 360 and Diff is round(3.6) = 4, so a pan at 179 goes to
                // 183 and is clamped to 180.
                int stepCount = (int)System.Math.Round((double)(r.Max - r.Min) / r.Stepping);
                int Diff = (int)System.Math.Round(speed * (((double)stepCount) / 100));
                if (Diff < r.Stepping)
                {
                    Diff = r.Stepping;
                }
                
                if (negative)
                {
                    Diff = -Diff;
                }

                int nextPosition = currentPosition + Diff;
                if (nextPosition > r.Max)
                {
                    nextPosition = r.Max;
                }

                if (nextPosition < r.Min)
                {
                    nextPosition = r.Min;
                }

                // The cached position advances only when Set returns 0, so a failed write retries
                // from the same place on the next tick.
                if (m_Control.Set(p, nextPosition, CameraControlFlags.Manual) == 0)
                {
                    currentPosition = nextPosition;
                }
            }
        }

        /// <summary>
        /// Loop of the fallback mover. Positions start as int.MaxValue so each axis is read from
        /// the device on its first step. While a command is active it steps zoom, then tilt, then
        /// pan every 30 ms; when everything is Halt it sleeps 100 ms and ends after 30 such idle
        /// passes. Any exception ends the thread without being reported.
        /// </summary>
        private void _MoveThread()
        {
            try
            {
                lock (this.m_MoveRunning)
                {
                    int tiltPosition = int.MaxValue;
                    int panPosition = int.MaxValue;
                    int zoomPosition = int.MaxValue;
                    int idleCount = 0;

                    while (!m_MoveThreadExit)
                    {
                        if (m_MoveState.PanTilt != PanTiltCommand.Halt || m_MoveState.Zoom != ZoomCommand.Halt)
                        {
                            switch (m_MoveState.Zoom)
                            {
                                case ZoomCommand.ZoomIn:
                                case ZoomCommand.ZoomOut:
                                    {
                                        if (m_ZoomRange.Enabled)
                                        {
                                            bool invertCommand = false;
                                            if (m_MoveState.Zoom == ZoomCommand.ZoomOut)
                                            {
                                                invertCommand = true;
                                            }

                                            _MoveProperty(CameraControlProperty.Zoom, m_ZoomRange, ref zoomPosition, m_MoveState.ZoomSpeed, invertCommand);
                                        }

                                        break;
                                    }
                            }

                            // PanTilt uses FocusNear to recall the default position, so it never
                            // steps here; pan and tilt move only when both absolute ranges are
                            // enabled.
                            if (m_MoveState.PanTilt != PanTiltCommand.Halt
                                && m_MoveState.PanTilt != PanTiltCommand.FocusNear)
                            {
                                if (m_PanRange.Enabled && m_TiltRange.Enabled)
                                {
                                    // Diagonal commands appear in both switches, so one pass steps
                                    // tilt and then pan.
                                    switch (m_MoveState.PanTilt)
                                    {
                                        case PanTiltCommand.TiltLeftUp:
                                        case PanTiltCommand.TiltUp:
                                        case PanTiltCommand.TiltRightUp:
                                            {
                                                // Up is the negative direction.
                                                _MoveProperty(CameraControlProperty.Tilt, m_TiltRange, ref tiltPosition, m_MoveState.TiltSpeed, true);
                                                break;
                                            }
                                        case PanTiltCommand.TiltLeftDown:
                                        case PanTiltCommand.TiltDown:
                                        case PanTiltCommand.TiltRightDown:
                                            {
                                                _MoveProperty(CameraControlProperty.Tilt, m_TiltRange, ref tiltPosition, m_MoveState.TiltSpeed, false);
                                                break;
                                            }
                                    }

                                    // Left is the negative pan direction.
                                    switch (m_MoveState.PanTilt)
                                    {
                                        case PanTiltCommand.TiltLeftUp:
                                        case PanTiltCommand.PanLeft:
                                        case PanTiltCommand.TiltLeftDown:
                                            {
                                                _MoveProperty(CameraControlProperty.Pan, m_PanRange, ref panPosition, m_MoveState.PanSpeed, true);
                                                break;
                                            }
                                        case PanTiltCommand.TiltRightUp:
                                        case PanTiltCommand.PanRight:
                                        case PanTiltCommand.TiltRightDown:
                                            {
                                                _MoveProperty(CameraControlProperty.Pan, m_PanRange, ref panPosition, m_MoveState.PanSpeed, false);
                                                break;
                                            }
                                    }
                                }
                            }

                            Thread.Sleep(30);
                        }
                        else
                        {
                            Thread.Sleep(100);

                            idleCount++;
                            if (idleCount >= 30) /* 3 seconds */
                            {
                                break;
                            }
                        }
                    }
                }

                // Runs after the lock is released. A command that arrived while the loop was
                // giving up met a failed TryEnter in _StartMoveThread, so a fresh thread is
                // started here for it.
                if (!m_MoveThreadExit
                    && (m_MoveState.PanTilt != PanTiltCommand.Halt || m_MoveState.Zoom != ZoomCommand.Halt))
                {
                    _StartMoveThread();
                }

                return;
            }
            catch (Exception)
            {
            }
        }

        #region IPTZProvider2 Members

        /// <summary>
        /// Keeps the object only when it implements IAMCameraControl; anything else leaves the
        /// previous m_Control in place.
        /// </summary>
        public void SetFilter(object o)
        {
            if (o is IAMCameraControl)
            {
                m_Control = (IAMCameraControl)o;
            }
        }

        public void Connect(string connection)
        {
            // When MTAInvoker.IsRequired is true the whole call is run again through
            // MTAInvoker.Invoke and this invocation returns; GetPosition, PanTilt, SetPosition and
            // Zoom open the same way.
            if (MTAInvoker.IsRequired())
            {
                MTAInvoker.Invoke(delegate(object state)
                {
                    this.Connect(connection);
                });

                return;
            }

            if (m_Control == null)
            {
                throw new PTZException("This camera does not support UVC PTZ control");
            }
            else
            {
                // Each GetRange fills Min, Max, Stepping, the device default into Value, and
                // Flags; a return of 0 marks that range usable. A failed query leaves Enabled
                // false, which selects the fallback paths elsewhere.
                int result = m_Control.GetRange(CameraControlProperty.Zoom, out m_ZoomRange.Min, out m_ZoomRange.Max, out m_ZoomRange.Stepping, out m_ZoomRange.Value, out m_ZoomRange.Flags);
                if (result == 0)
                {
                    m_ZoomRange.Enabled = true;
                }

                result = m_Control.GetRange(CameraControlProperty.Pan, out m_PanRange.Min, out m_PanRange.Max, out m_PanRange.Stepping, out m_PanRange.Value, out m_PanRange.Flags);
                if (result == 0)
                {
                    m_PanRange.Enabled = true;
                }

                result = m_Control.GetRange(CameraControlProperty.Tilt, out m_TiltRange.Min, out m_TiltRange.Max, out m_TiltRange.Stepping, out m_TiltRange.Value, out m_TiltRange.Flags);
                if (result == 0)
                {
                    m_TiltRange.Enabled = true;
                }

                // The relative properties are reached by casting CameraControlFeature values;
                // these speed ranges decide whether PanTilt and Zoom use device speed control or
                // the move thread.
                result = m_Control.GetRange((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_PAN_RELATIVE, out m_PanSpeedRange.Min, out m_PanSpeedRange.Max, out m_PanSpeedRange.Stepping, out m_PanSpeedRange.Value, out m_PanSpeedRange.Flags);
                if (result == 0)
                {
                    m_PanSpeedRange.Enabled = true;
                }

                result = m_Control.GetRange((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_TILT_RELATIVE, out m_TiltSpeedRange.Min, out m_TiltSpeedRange.Max, out m_TiltSpeedRange.Stepping, out m_TiltSpeedRange.Value, out m_TiltSpeedRange.Flags);
                if (result == 0)
                {
                    m_TiltSpeedRange.Enabled = true;
                }

                result = m_Control.GetRange((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_ZOOM_RELATIVE, out m_ZoomSpeedRange.Min, out m_ZoomSpeedRange.Max, out m_ZoomSpeedRange.Stepping, out m_ZoomSpeedRange.Value, out m_ZoomSpeedRange.Flags);
                if (result == 0)
                {
                    m_ZoomSpeedRange.Enabled = true;
                }

                // Set even when every range query failed; only a null m_Control stops Connect.
                m_Connected = true;
            }
        }

        public void Disconnect()
        {
            // Halting m_MoveState lets the move thread go idle and stop on its own; m_Control and
            // the ranges are kept.
            if (m_Connected)
            {
                m_MoveState.PanTilt = PanTiltCommand.Halt;
                m_MoveState.Zoom = ZoomCommand.Halt;
                m_Connected = false;
            }
        }

        public void Focus(FocusCommand f, float speed)
        {
        }

        public PTZPosition GetPosition()
        {
            if (MTAInvoker.IsRequired())
            {
                // The result comes back through res, which the delegate assigns.
                PTZPosition res = null;
                MTAInvoker.Invoke(delegate(object state)
                {
                    res = GetPosition();
                });

                return res;
            }
            else
            {
                // Reads each axis and maps it to 0..1 through its range; an axis whose Get does
                // not return 0 keeps the value PTZPosition gives it.
                CameraControlFlags unused;
                int result;
                PTZPosition p = new PTZPosition();
                int i = 0;

                unused = CameraControlFlags.None;
                result = m_Control.Get(CameraControlProperty.Zoom, out i, out unused);
                if (result == 0)
                {
                    p.Zoom = GetRangeSingle(m_ZoomRange, i);
                }

                result = m_Control.Get(CameraControlProperty.Pan, out i, out unused);
                if (result == 0)
                {
                    p.Pan = GetRangeSingle(m_PanRange, i);
                }

                result = m_Control.Get(CameraControlProperty.Tilt, out i, out unused);
                if (result == 0)
                {
                    p.Tilt = GetRangeSingle(m_TiltRange, i);
                }

                return p;
            }
        }

        /// <summary>
        /// Maps a raw device value into 0..1 as (value - Min) / (Max - Min): with Min -180 and Max
        /// 180, a value of 0 gives 0.5. A disabled range or a value below Min gives 0, a value
        /// above Max gives 1, and a range with Min equal to Max gives 1.
        /// </summary>
        private float GetRangeSingle(RangeValue r, int value)
        {
            if (r.Enabled == false)
            {
                return 0.0f;
            }

            if (value < r.Min)
            {
                return 0.0f;
            }

            if (value > r.Max)
            {
                return 1.0f;
            }

            if (r.Min == r.Max)
            {
                return 1.0f;
            }

            // Max below Min counts as no usable range.
            if ((r.Max - r.Min) <= 0)
            {
                return 0.0f;
            }
            
            float d = value;
            d -= r.Min;
            d /= (r.Max - r.Min);
            return d;
        }

        /// <summary>
        /// Inverse of GetRangeSingle: clamps the fraction to 0..1 and returns Min + value * (Max -
        /// Min), rounded. Math.Round rounds halves to even, so with Min 0 and Max 5 a value of 0.5
        /// gives 2.5 and then 2. A disabled range gives 0 and a one-point range gives Max.
        /// </summary>
        private int GetRangeInteger(RangeValue r, float value)
        {
            if (r.Enabled == false)
            {
                return 0;
            }

            if (r.Min == r.Max)
            {
                return r.Max;
            }

            if ((r.Max - r.Min) <= 0)
            {
                return 0;
            }

            if (value < 0)
            {
                return r.Min;
            }

            if (value > 1.0f)
            {
                return r.Max;
            }

            value *= (r.Max - r.Min);
            value += r.Min;
            return (int)(System.Math.Round((double)value));
        }

        public bool IsConnected()
        {
            return m_Connected;
        }

        /// <summary>
        /// With both relative speed ranges enabled, each speed is mapped into its device speed
        /// range and written to the relative tilt and pan properties, negative for up and left; any
        /// command that does not move an axis writes 0 to stop it. Otherwise the command and speeds
        /// go to m_MoveState for the move thread.
        /// </summary>
        public void PanTilt(PanTiltCommand pt, float panSpeed, float tiltSpeed)
        {
            if (MTAInvoker.IsRequired())
            {
                MTAInvoker.Invoke(delegate(object state)
                {
                    this.PanTilt(pt, panSpeed, tiltSpeed);
                });

                return;
            }

            if (m_TiltSpeedRange.Enabled && m_PanSpeedRange.Enabled)
            {
                int Result;
                switch (pt)
                {
                    case PanTiltCommand.TiltLeftUp:
                    case PanTiltCommand.TiltUp:
                    case PanTiltCommand.TiltRightUp:
                        {
                            int s = GetRangeInteger(this.m_TiltSpeedRange, tiltSpeed);
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_TILT_RELATIVE, -s, CameraControlFlags.Manual);
                            break;
                        }
                    case PanTiltCommand.TiltLeftDown:
                    case PanTiltCommand.TiltDown:
                    case PanTiltCommand.TiltRightDown:
                        {
                            int s = GetRangeInteger(this.m_TiltSpeedRange, tiltSpeed);
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_TILT_RELATIVE, s, CameraControlFlags.Manual);
                            break;
                        }
                    default:
                        {
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_TILT_RELATIVE, 0, CameraControlFlags.Manual);
                            break;
                        }
                }

                switch (pt)
                {
                    case PanTiltCommand.TiltLeftUp:
                    case PanTiltCommand.PanLeft:
                    case PanTiltCommand.TiltLeftDown:
                        {
                            int s = GetRangeInteger(this.m_PanSpeedRange, panSpeed);
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_PAN_RELATIVE, -s, CameraControlFlags.Manual);
                            break;
                        }
                    case PanTiltCommand.TiltRightUp:
                    case PanTiltCommand.PanRight:
                    case PanTiltCommand.TiltRightDown:
                        {
                            int s = GetRangeInteger(this.m_PanSpeedRange, panSpeed);
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_PAN_RELATIVE, s, CameraControlFlags.Manual);
                            break;
                        }
                    default:
                        {
                            Result = m_Control.Set((CameraControlProperty)CameraControlFeature.KSPROPERTY_CAMERACONTROL_PAN_RELATIVE, 0, CameraControlFlags.Manual);
                            break;
                        }
                }
            }
            else
            {
                m_MoveState.PanSpeed = panSpeed;
                m_MoveState.TiltSpeed = tiltSpeed;
                m_MoveState.PanTilt = pt;
                // Halt only needs m_MoveState updated, since a running thread sees it; FocusNear
                // is handled below.
                if (pt != PanTiltCommand.Halt
                    && pt != PanTiltCommand.FocusNear)
                {
                    _StartMoveThread();
                }
            }

            // FocusNear recalls the defaults that Connect read into each range's Value, sent as
            // absolute positions through SetPosition. In the relative branch it first falls into
            // the default cases, so both axes are stopped before the move.
            if (pt == PanTiltCommand.FocusNear)
            {
                PTZPosition p = new PTZPosition();
                p.Zoom = GetRangeSingle(m_ZoomRange, m_ZoomRange.Value);
                p.Pan = GetRangeSingle(m_PanRange, m_PanRange.Value);
                p.Tilt = GetRangeSingle(m_TiltRange, m_TiltRange.Value);
                SetPosition(p);
            }
        }

        /// <summary>
        /// Converts each 0..1 axis to a device value and writes zoom, pan and tilt in that order. A
        /// disabled range converts to 0, which is still sent, and the Set results are not checked.
        /// </summary>
        public void SetPosition(PTZPosition p)
        {
            if (MTAInvoker.IsRequired())
            {
                MTAInvoker.Invoke(delegate(object state)
                {
                    this.SetPosition(p);
                });

                return;
            }
            else
            {
                int result;
                int pos;

                pos = GetRangeInteger(m_ZoomRange, p.Zoom);
                result = m_Control.Set(CameraControlProperty.Zoom, pos, CameraControlFlags.Manual);

                pos = GetRangeInteger(m_PanRange, p.Pan);
                result = m_Control.Set(CameraControlProperty.Pan, pos, CameraControlFlags.Manual);

                pos = GetRangeInteger(m_TiltRange, p.Tilt);
                result = m_Control.Set(CameraControlProperty.Tilt, pos, CameraControlFlags.Manual);
            }
        }

        public void Tally(bool preview, bool output)
        {
        }

        /// <summary>
        /// Same split as PanTilt: with a relative zoom speed range the mapped speed is written
        /// directly, negative for ZoomOut, and Halt or any other command writes 0; without it the
        /// move thread steps the absolute zoom position.
        /// </summary>
        public void Zoom(ZoomCommand z, float speed)
        {
            if (MTAInvoker.IsRequired())
            {
                MTAInvoker.Invoke(delegate(object state)
                {
                    this.Zoom(z, speed);
                });

                return;
            }

            CameraControlFeature cmd = CameraControlFeature.KSPROPERTY_CAMERACONTROL_ZOOM_RELATIVE;
            RangeValue r = m_ZoomSpeedRange;
            if (r.Enabled)
            {
                switch (z)
                {
                    case ZoomCommand.ZoomOut:
                        {
                            int s = GetRangeInteger(r, speed);
                            int result = m_Control.Set((CameraControlProperty)cmd, -s, CameraControlFlags.Manual);
                            break;
                        }
                    case ZoomCommand.ZoomIn:
                        {
                            int s = GetRangeInteger(r, speed);
                            int result = m_Control.Set((CameraControlProperty)cmd, s, CameraControlFlags.Manual);
                            break;
                        }
                    default:
                        {
                            int result = m_Control.Set((CameraControlProperty)cmd, 0, CameraControlFlags.Manual);
                            break;
                        }
                }
            }
            else
            {
                m_MoveState.ZoomSpeed = speed;
                m_MoveState.Zoom = z;
                if (z != ZoomCommand.Halt)
                {
                    _StartMoveThread();
                }
            }
        }

        /// <summary>
        /// The speeds are ignored; the move is the same absolute SetPosition.
        /// </summary>
        public void SetPosition2(PTZPosition p, float panTiltSpeed, float zoomSpeed)
        {
            SetPosition(p);
        }
        #endregion

        /// <summary>
        /// Command and speeds shared with the move thread. The defaults are Halt with speed 1.0,
        /// which _MoveProperty reads as one percent of the step count per tick.
        /// </summary>
        private class MoveState
        {
            public PanTiltCommand PanTilt;
            public float PanSpeed;
            public float TiltSpeed;
            public ZoomCommand Zoom;
            public float ZoomSpeed;

            public MoveState()
            {
                PanTilt = PanTiltCommand.Halt;
                PanSpeed = 1.0f;
                TiltSpeed = 1.0f;
                Zoom = ZoomCommand.Halt;
                ZoomSpeed = 1.0f;
            }
        }

        /// <summary>
        /// Raw limits of one camera property as GetRange reports them; Value holds the device
        /// default, not the current position.
        /// </summary>
        private class RangeValue
        {
            public bool Enabled;
            public int Min;
            public int Max;
            public int Stepping;
            public int Value;
            public CameraControlFlags Flags;
        }

    }
}
