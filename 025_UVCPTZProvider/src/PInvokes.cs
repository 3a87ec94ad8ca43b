/*
 * Declares the DirectShow IAMCameraControl COM interface and the enums used with it, so the
 * provider can read ranges and get or set pan, tilt, zoom and related properties on a capture
 * filter. CameraControlFeature numbers the same properties and adds relative and other ones, so
 * its values can be cast to CameraControlProperty.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace UVCPTZProvider
{
    [ComImport, Guid("C6E13370-30AC-11d0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAMCameraControl
    {
        /// <summary>
        /// PreserveSig makes each method return its HRESULT as an int instead of throwing; callers
        /// treat 0 as success.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetRange(
            [In] CameraControlProperty Property,
            out int pMin,
            out int pMax,
            out int pSteppingDelta,
            out int pDefault,
            out CameraControlFlags pCapsFlags
        );

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Set(
            [In] CameraControlProperty Property,
            [In] int lValue,
            [In] CameraControlFlags Flags
        );

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Get(
            [In] CameraControlProperty Property,
            out int lValue,
            out CameraControlFlags Flags
        );
    }

    /// <summary>
    /// Holds only the first seven properties; the rest are reached through CameraControlFeature.
    /// </summary>
    public enum CameraControlProperty
    {
        Pan = 0,
        Tilt,
        Roll,
        Zoom,
        Exposure,
        Iris,
        Focus
    } 

    /// <summary>
    /// Values are cast to CameraControlProperty, so the order must stay as listed: PAN_RELATIVE,
    /// for instance, is 10 and ZOOM_RELATIVE is 13.
    /// </summary>
    public enum CameraControlFeature
    {
        KSPROPERTY_CAMERACONTROL_PAN = 0,
        KSPROPERTY_CAMERACONTROL_TILT,
        KSPROPERTY_CAMERACONTROL_ROLL,
        KSPROPERTY_CAMERACONTROL_ZOOM,
        KSPROPERTY_CAMERACONTROL_EXPOSURE,
        KSPROPERTY_CAMERACONTROL_IRIS,
        KSPROPERTY_CAMERACONTROL_FOCUS,
        KSPROPERTY_CAMERACONTROL_SCANMODE,
        KSPROPERTY_CAMERACONTROL_PRIVACY,
        KSPROPERTY_CAMERACONTROL_PANTILT,
        KSPROPERTY_CAMERACONTROL_PAN_RELATIVE,
        KSPROPERTY_CAMERACONTROL_TILT_RELATIVE,
        KSPROPERTY_CAMERACONTROL_ROLL_RELATIVE,
        KSPROPERTY_CAMERACONTROL_ZOOM_RELATIVE,
        KSPROPERTY_CAMERACONTROL_EXPOSURE_RELATIVE,
        KSPROPERTY_CAMERACONTROL_IRIS_RELATIVE,
        KSPROPERTY_CAMERACONTROL_FOCUS_RELATIVE,
        KSPROPERTY_CAMERACONTROL_PANTILT_RELATIVE,
        KSPROPERTY_CAMERACONTROL_FOCAL_LENGTH,
        KSPROPERTY_CAMERACONTROL_AUTO_EXPOSURE_PRIORITY
    }

    /// <summary>
    /// Passed as Manual on every Set in this code.
    /// </summary>
    [Flags]
    public enum CameraControlFlags
    {
        None = 0,
        Auto = 1,
        Manual = 2
    }
}
