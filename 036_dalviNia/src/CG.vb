' Declares P/Invoke entry points into the macOS CoreFoundation, CoreGraphics, ImageIO, IOKit and
' IOSurface frameworks, plus a few managed helpers built on them. Handles come back as IntPtr, and
' anything obtained from a Create or Copy function is owned by the caller until it is passed to
' CFRelease or the matching Release function. CFStringToString turns CoreFoundation strings into
' .NET strings. GetWindowList uses it while walking the on-screen window dictionaries and filling
' CGWindow objects according to the CGWindowSelectors bits. PreventSleep builds two CFStrings,
' asks IOKit for a power assertion and releases the strings afterward, and the remaining shared
' functions are one-line wrappers that expose private imports.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Public NotInheritable Class CG
    
    ''' <summary>
    ''' Bit flags telling GetWindowList which fields to read from each window dictionary; All is 7,
    ''' so every field is filled, and any field whose bit is clear keeps its default value.
    ''' </summary>
    <Flags()>
    Public Enum CGWindowSelectors As Integer
        [Number] = 1
        OwnerName = 2
        Bounds = 4
        All = [Number] Or OwnerName Or Bounds
    End Enum
    
    ''' <summary>
    ''' Plain result holder filled by GetWindowList; ID stays 0, OwnerName stays Nothing and Bounds
    ''' stays all zeros when the matching selector bit is clear or the dictionary lacks that key.
    ''' </summary>
    Public Class CGWindow
        Public ID As Integer
        Public OwnerName As String
        Public Bounds As CGRect
    End Class
    
    
    ''' <summary>
    ''' Managed shape of the display stream frame callback, using the C calling convention, where
    ''' frameSurface is an IOSurface pointer. The garbage collector does not track a delegate
    ''' through a pointer handed to native code, so managed code must hold a reference for as long
    ''' as the stream can call it.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Sub CGDisplayStreamFrameAvailableHandler(ByVal status As CGDisplayStreamFrameStatus, ByVal displayTime As UInt64, ByVal frameSurface As IntPtr, ByVal updateRef As IntPtr)
    ''' <summary>
    ''' Frame status codes received by the callback; the numbers must equal the native constants
    ''' because the value crosses the boundary as a plain Integer.
    ''' </summary>
    Public Enum CGDisplayStreamFrameStatus As Integer
        kCGDisplayStreamFrameStatusFrameComplete = 0
        kCGDisplayStreamFrameStatusFrameIdle = 1
        kCGDisplayStreamFrameStatusFrameBlank = 2
        kCGDisplayStreamFrameStatusStopped = 3
    End Enum
    
    
    ''' <summary>
    ''' Option bits for CGWindowListCopyWindowInfo, combined with Or; All is 0, meaning no filtering
    ''' bit is set, and GetWindowList passes OnScreenOnly Or ExcludeDesktopElements, which is 17.
    ''' </summary>
    <Flags()>
    Public Enum CGWindowListOption As Integer
        All = 0
        OnScreenOnly = 1
        OnScreenAboveWindow = 2
        OnScreenBelowWindow = 4
        IncludingWindow = 8
        ExcludeDesktopElements = 16
    End Enum
    
    
    ''' <summary>
    ''' Rendering intents passed to image creation calls; the native side receives the explicit
    ''' numbers, not the declaration order, which is why RelativeColorimetric is 2 while
    ''' AbsoluteColorimetric is 1.
    ''' </summary>
    Public Enum CGColorRenderingIntent As Integer
        [Default] = 0
        RelativeColorimetric = 2
        AbsoluteColorimetric = 1
        Perceptual = 3
        Saturation = 4
    End Enum
    
    
    ''' <summary>
    ''' Creates a power management assertion from CFString type and name handles; the new id comes
    ''' back through assertionId, and the Integer result is an IOReturn status.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/IOKit.framework/IOKit")> _
    Public Shared Function IOPMAssertionCreateWithName(ByVal assertionType As IntPtr, ByVal assertionLevel As UInteger, ByVal assertionName As IntPtr, ByRef assertionId As UInteger) As Integer
    End Function
    
    ''' <summary>
    ''' CharSet.Unicode marshals str as a UTF-16 buffer, so count is the number of UTF-16 code
    ''' units, which is String.Length; the returned CFString belongs to the caller and must be
    ''' passed to CFRelease.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=CharSet.Unicode)> _
    Public Shared Function CFStringCreateWithCharacters(ByVal allocator As IntPtr, ByVal str As String, ByVal count As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' Writes the encoded output for every image added to the destination; it is called after
    ''' CGImageDestinationAddImage, and the backing CFMutableData is complete only once it returns
    ''' True.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageDestinationFinalize(ByVal handle As IntPtr) As Boolean
    End Function
    
    ''' <summary>
    ''' Creates a growable CFData, where capacity 0 means no fixed limit; with CFDataGetLength and
    ''' CFDataGetMutableBytePtr, managed code can read back bytes written into it, for example by an
    ''' image destination.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDataCreateMutable(ByVal allocator As IntPtr, ByVal capacity As UInteger) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDataGetLength(ByVal theData As IntPtr) As UInteger
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDataGetMutableBytePtr(ByVal theData As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' The managed array is marshaled as a pointer to its elements and CoreFoundation copies length
    ''' bytes from it, so length must not exceed the array length.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDataCreate(ByVal allocator As IntPtr, ByVal bytes As Byte(), ByVal length As UInteger) As IntPtr
    End Function
    
    ''' <summary>
    ''' Wraps a CFData as a data provider for image creation; the provider is freed with
    ''' CGDataProviderRelease.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDataProviderCreateWithCFData(ByVal data As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGDataProviderRelease(ByVal [provider] As IntPtr)
    End Sub
    
    ''' <summary>
    ''' Two overloads append bytes, one from a managed array and one from a raw native pointer; in
    ''' both, length is the number of bytes read from the source.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFDataAppendBytes(ByVal theData As IntPtr, ByVal bytes As Byte(), ByVal length As UInteger)
    End Sub
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFDataAppendBytes(ByVal theData As IntPtr, ByVal bytes As IntPtr, ByVal length As UInteger)
    End Sub
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Sub CGImageDestinationAddImage(ByVal handle As IntPtr, ByVal image As IntPtr, ByVal properties As IntPtr)
    End Sub
    
    ''' <summary>
    ''' Creates an image destination that writes into a CFMutableData; stringType is a CFString type
    ''' identifier and count is the number of images that will be added.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageDestinationCreateWithData(ByVal data As IntPtr, ByVal stringType As IntPtr, ByVal count As IntPtr, ByVal options As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' CGImage size and format queries; the native results are size_t, hence IntPtr, so values stay
    ''' correct in 64-bit processes.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageGetHeight(ByVal image As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageGetWidth(ByVal image As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageGetBitsPerPixel(ByVal image As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Function CGImageGetColorSpace(ByVal image As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO")> _
    Public Shared Sub CGImageDestinationSetProperties(ByVal handle As IntPtr, ByVal props As IntPtr)
    End Sub
    
    ''' <summary>
    ''' The private display imports below are reached only through the public wrapper functions at
    ''' the end of the class.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGMainDisplayID() As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGDisplayIDToOpenGLDisplayMask(ByVal displayID As Integer) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGOpenGLDisplayMaskToDisplayID(ByVal displayID As Integer) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGImageRelease(ByVal handle As IntPtr)
    End Sub
    
    ''' <summary>
    ''' Gives up one reference obtained from a Create, Copy or CFRetain call; CoreFoundation treats
    ''' passing IntPtr.Zero here as an error.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFRelease(ByVal obj As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' Creates a mutable dictionary; passing IntPtr.Zero for both callback tables means the
    ''' dictionary neither retains nor releases its keys and values.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDictionaryCreateMutable(ByVal allocator As IntPtr, ByVal capacity As UInteger, ByVal keyCallBacks As IntPtr, ByVal valueCallBacks As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFDictionarySetValue(ByVal theDict As IntPtr, ByVal key As IntPtr, ByVal value As IntPtr)
    End Sub
    
    ''' <summary>
    ''' Follows the Get rule: the returned value belongs to the dictionary, so callers such as
    ''' GetWindowList do not release it, and the result is IntPtr.Zero when the key is absent.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFDictionaryGetValue(ByVal theDict As IntPtr, ByVal key As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFRetain(ByVal theObject As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' Length is counted in UTF-16 code units, the same unit CFStringGetCharacters copies.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=CharSet.Unicode)> _
    Public Shared Function CFStringGetLength(ByVal handle As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=CharSet.Unicode)> _
    Public Shared Function CFStringGetCharactersPtr(ByVal handle As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' Copies the characters in range into buffer, which must hold at least Length times 2 bytes.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", CharSet:=CharSet.Unicode)> _
    Public Shared Sub CFStringGetCharacters(ByVal handle As IntPtr, ByVal range As CFRange, ByVal buffer As IntPtr)
    End Sub
    
    ''' <summary>
    ''' Decodes a rectangle dictionary, such as a window's bounds entry, into a CGRect; the result
    ''' is False when the dictionary does not describe a rectangle.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGRectMakeWithDictionaryRepresentation(ByVal theDict As IntPtr, <Out()> ByRef rect As CGRect) As Boolean
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGRectCreateDictionaryRepresentation(ByVal rect As CGRect) As IntPtr
    End Function
    
    ''' <summary>
    ''' theValue is passed by reference so the native side receives a pointer to a 32-bit float,
    ''' which matches kCFNumberFloatType.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFNumberCreate(ByVal allocator As IntPtr, ByVal theType As CFNumberType, ByRef theValue As Single) As IntPtr
    End Function
    
    ''' <summary>
    ''' theValue must point to memory large enough for theType, and GetWindowList passes a 4-byte
    ''' buffer with kCFNumberSInt32Type; the result is False when the conversion loses range or
    ''' precision.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFNumberGetValue(ByVal number As IntPtr, ByVal theType As CFNumberType, ByVal theValue As IntPtr) As Boolean
    End Function
    
    ''' <summary>
    ''' Creates a display stream that invokes the supplied block for each frame, with outputWidth
    ''' and outputHeight passed as size_t. Frames arrive through the source from
    ''' CGDisplayStreamGetRunLoopSource, which is added with CFRunLoopAddSource, and that loop must
    ''' run for callbacks to fire.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayStreamCreate(ByVal displayID As UInt32, ByVal outputWidth As System.IntPtr, ByVal outputHeight As System.IntPtr, ByVal pixelFormat As Integer, ByVal properties As IntPtr, ByRef block As OSXHelpers.BlockLiteral) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayStreamGetRunLoopSource(ByVal stream As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayStreamStart(ByVal stream As IntPtr) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayStreamStop(ByVal stream As IntPtr) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGBitmapContextCreateImage(ByVal c As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' activeDspys must have room for maxDisplays ids; dspyCount receives the number written, and
    ''' the Integer result is a CGError code where 0 means success.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGGetDisplaysWithRect(ByVal rect As CGRect, ByVal maxDisplays As UInteger, ByVal activeDspys As UInteger(), ByRef dspyCount As UInteger) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGGetActiveDisplayList(ByVal maxDisplays As UInteger, ByVal activeDspys As UInteger(), ByRef dspyCount As UInteger) As Integer
    End Function
    
    ''' <summary>
    ''' Returns the display rectangle in global coordinates; CGRect comes back by value, so its
    ''' field layout must match the native structure.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayBounds(ByVal displayID As UInteger) As CGRect
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGDisplayPixelsWide(ByVal displayID As Integer) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGDisplayPixelsHigh(ByVal displayID As Integer) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGDisplayIsCaptured(ByVal displayID As Integer) As Boolean
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGShieldingWindowID(ByVal display As Integer) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Private Shared Function CGShieldingWindowLevel() As Integer
    End Function
    
    ''' <summary>
    ''' Captures a whole display, or a rectangle of it, into a new CGImage that the caller frees
    ''' with CGImageRelease.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayCreateImage(ByVal display As Integer) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDisplayCreateImageForRect(ByVal display As Integer, ByVal rect As CGRect) As IntPtr
    End Function
    
    ''' <summary>
    ''' Creates a bitmap drawing context, released with CGContextRelease. With data IntPtr.Zero,
    ''' CoreGraphics allocates the pixel memory; otherwise data must hold bytesPerRow times height
    ''' bytes.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGBitmapContextCreate(ByVal data As IntPtr, ByVal width As System.UIntPtr, ByVal height As System.UIntPtr, ByVal bitsPerComponent As System.UIntPtr, ByVal bytesPerRow As System.UIntPtr, ByVal colorSpace As IntPtr, ByVal bitmapInfo As UInteger) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGContextRelease(ByVal handle As IntPtr)
    End Sub
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGColorSpaceCreateDeviceRGB() As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGColorSpaceRelease(ByVal handle As IntPtr)
    End Sub
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGContextConvertRectToDeviceSpace(ByVal c As IntPtr, ByVal rect As CGRect) As CGRect
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGContextConvertRectToUserSpace(ByVal c As IntPtr, ByVal rect As CGRect) As CGRect
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGContextSetInterpolationQuality(ByVal c As IntPtr, ByVal quality As Integer)
    End Sub
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Sub CGContextDrawImage(ByVal c As IntPtr, ByVal rect As CGRect, ByVal image As IntPtr)
    End Sub
    
    ''' <summary>
    ''' decode may be Nothing, which marshals as a null pointer and leaves sample values unmapped.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGImageCreateWithPNGDataProvider(ByVal source As IntPtr, ByVal decode As Single(), ByVal shouldInterpolate As Boolean, ByVal intent As CGColorRenderingIntent) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGImageCreate(ByVal width As Integer, ByVal height As Integer, ByVal bitsPerComponent As Integer, ByVal bitsPerPixel As Integer, ByVal bytesPerRow As Integer, ByVal colorSpace As IntPtr, ByVal bitmapInfo As UInteger, ByVal [provider] As IntPtr, ByVal decode As Single(), ByVal shouldInterpolate As Boolean, ByVal intent As CGColorRenderingIntent) As IntPtr
    End Function
    
    ''' <summary>
    ''' Copies an array of per-window dictionaries, and the caller frees the array with CFRelease;
    ''' with relativeToWindow 0 and the OnScreenOnly bit, it lists all on-screen windows.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGWindowListCopyWindowInfo(ByVal windowListOption As CGWindowListOption, ByVal relativeToWindow As UInteger) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFArrayGetCount(ByVal theArray As IntPtr) As Integer
    End Function
    
    ''' <summary>
    ''' idx is a CFIndex, hence IntPtr; the returned value follows the Get rule and stays owned by
    ''' the array.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFArrayGetValueAtIndex(ByVal theArray As IntPtr, ByVal idx As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFRunLoopGetMain() As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFRunLoopGetCurrent() As IntPtr
    End Function
    
    ''' <summary>
    ''' mode is a CFString handle naming the run loop mode the source is registered in.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFRunLoopAddSource(ByVal rl As IntPtr, ByVal source As IntPtr, ByVal mode As IntPtr)
    End Sub
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFRunLoopRemoveSource(ByVal rl As IntPtr, ByVal source As IntPtr, ByVal mode As IntPtr)
    End Sub
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Sub CFRunLoopRun()
    End Sub
    
    ''' <summary>
    ''' Runs the current thread's loop for at most seconds; with returnAfterSourceHandled True, it
    ''' returns as soon as one source has been handled.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFRunLoopRunInMode(ByVal mode As IntPtr, ByVal seconds As Double, ByVal returnAfterSourceHandled As Boolean) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFBundleGetMainBundle() As IntPtr
    End Function
    
    ''' <summary>
    ''' Returns the address of a named data symbol exported by the bundle, such as a framework
    ''' constant, or IntPtr.Zero when the name is not found.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFBundleGetDataPointerForName(ByVal bundle As IntPtr, ByVal symbolName As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation")> _
    Public Shared Function CFBundleGetBundleWithIdentifier(ByVal bundleID As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' IOSurface accessors for frame surfaces; CPU reads through the base address belong between
    ''' IOSurfaceLock and IOSurfaceUnlock so the buffer contents are consistent.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceGetBytesPerRow(ByVal buffer As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceGetBaseAddress(ByVal buffer As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceGetWidth(ByVal buffer As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceGetHeight(ByVal buffer As IntPtr) As IntPtr
    End Function
    
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceLock(ByVal buffer As IntPtr, ByVal options As UInteger, ByVal seed As IntPtr) As Integer
    End Function
    
    <DllImport("/System/Library/Frameworks/IOSurface.framework/IOSurface")> _
    Public Shared Function IOSurfaceUnlock(ByVal buffer As IntPtr, ByVal options As UInteger, ByVal seed As IntPtr) As Integer
    End Function
    
    ''' <summary>
    ''' Wraps a raw byte pointer as a data provider; with releaseDataCallback IntPtr.Zero nothing is
    ''' notified when the provider is freed, so the memory must outlive every image made from it.
    ''' </summary>
    <DllImport("/System/Library/Frameworks/ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics")> _
    Public Shared Function CGDataProviderCreateWithData(ByVal extraParam As IntPtr, ByVal data As IntPtr, ByVal size As IntPtr, ByVal releaseDataCallback As IntPtr) As IntPtr
    End Function
    
    ''' <summary>
    ''' Holds only the two number types this class uses; each value must equal the CoreFoundation
    ''' constant of the same name.
    ''' </summary>
    Public Enum CFNumberType As Integer
        kCFNumberSInt32Type = 3
        kCFNumberFloatType = 12
    End Enum
    
    ''' <summary>
    ''' Mirrors CoreFoundation's range with two pointer-sized fields, so it passes by value with the
    ''' native structure's size on either word size.
    ''' </summary>
    Public Structure CFRange
        Public Location As IntPtr
        Public Length As IntPtr
    End Structure
    
    ''' <summary>
    ''' Requests a display sleep assertion from IOKit; it throws when no assertion id comes back,
    ''' with the returned status code in the message.
    ''' </summary>
    Public Shared Sub PreventSleep()
        Dim assertionAsStr As String = "NoDisplaySleepAssertion"
        ' The length in UTF-16 units, 23 for this text, is the character count
        ' CFStringCreateWithCharacters expects.
        Dim assertionType As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, assertionAsStr, New IntPtr(assertionAsStr.Length))
        
        Dim nameAsStr As String = "vMix Desktop Capture"
        Dim name As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, nameAsStr, New IntPtr(nameAsStr.Length))
        
        Try
            Dim assertionId As UInteger = 0
            Dim err As Integer = 0
            ' The call writes the new id into assertionId, which starts at 0 so a failed call can
            ' be detected below.
            err = CG.IOPMAssertionCreateWithName(assertionType, 255, name, assertionId)
            
            ' Success is judged by the id, not by err; the status appears only in the exception
            ' text.
            If assertionId = 0 Then
                Throw New Exception("DisableSleepError:" + err.ToString())
            End If
        Finally
            ' Finally releases both CFStrings on success and on the exception path alike.
            CG.CFRelease(assertionType)
            CG.CFRelease(name)
        End Try
    End Sub
    
    ''' <summary>
    ''' Thin public wrappers around the private CoreGraphics display-id imports.
    ''' </summary>
    Public Shared Function MainDisplayID() As Integer
        Return CGMainDisplayID()
    End Function
    
    Public Shared Function IDToOpenGLDisplayMask(ByVal displayID As Integer) As Integer
        Return CGDisplayIDToOpenGLDisplayMask(displayID)
    End Function
    
    Public Shared Function OpenGLDisplayMaskToID(ByVal displayID As Integer) As Integer
        Return CGOpenGLDisplayMaskToDisplayID(displayID)
    End Function
    
    ''' <summary>
    ''' Converts a CFString to a .NET string. IntPtr.Zero gives Nothing and an empty CFString gives
    ''' an empty string; any other string has its UTF-16 characters copied through unmanaged memory.
    ''' </summary>
    Public Shared Function CFStringToString(ByVal handle As IntPtr) As String
        If handle <> IntPtr.Zero Then
            Dim len As Integer = CG.CFStringGetLength(handle).ToInt32()
            
            If len > 0 Then
                Dim allChars As CG.CFRange = New CG.CFRange With {.Location = New IntPtr(0), .Length = New IntPtr(len)}
                
                ' Two bytes per UTF-16 unit, so a 5-character string needs a 10-byte buffer.
                Dim buf As IntPtr = Marshal.AllocHGlobal(New IntPtr(len * 2))
                
                Try
                    CG.CFStringGetCharacters(handle, allChars, buf)
                    ' Returning inside Try still runs Finally, so the buffer is freed after the
                    ' characters have been copied into the managed string.
                    Return Marshal.PtrToStringUni(buf, len)
                Finally
                    Marshal.FreeHGlobal(buf)
                End Try
            Else
                Return ""
            End If
        Else
            Return Nothing
        End If
    End Function
    
    ''' <summary>
    ''' Returns one CGWindow per non-null entry, covering on-screen windows other than desktop
    ''' elements, with only the selected fields filled. The array is empty when the window list
    ''' cannot be copied, has no entries, or a key string cannot be created.
    ''' </summary>
    Public Shared Function GetWindowList(ByVal selectors As CGWindowSelectors) As CGWindow()
        Dim r As List(Of CGWindow) = New List(Of CGWindow)()
        
        Dim data As IntPtr = CG.CGWindowListCopyWindowInfo(CGWindowListOption.OnScreenOnly Or CGWindowListOption.ExcludeDesktopElements, 0)
        
        If data <> IntPtr.Zero Then
            Dim len As Integer = CG.CFArrayGetCount(data)
            
            If len > 0 Then
                ' Each dictionary key is built as a CFString whose text matches the CoreGraphics
                ' key name, and the three keys are released after the loop.
                Dim ownerNameKey As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, "kCGWindowOwnerName", New IntPtr("kCGWindowOwnerName".Length))
                Dim boundsKey As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, "kCGWindowBounds", New IntPtr("kCGWindowBounds".Length))
                Dim numberKey As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, "kCGWindowNumber", New IntPtr("kCGWindowNumber".Length))
                
                ' Non-short-circuit And evaluates all three tests, and any zero handle skips the
                ' whole loop.
                If ownerNameKey <> IntPtr.Zero And boundsKey <> IntPtr.Zero And numberKey <> IntPtr.Zero Then
                    Dim index As Integer
                    
                    Dim handle As IntPtr
                    
                    Dim windowInfo As CGWindow
                    
                    For index = 0 To (len - 1)
                        handle = CG.CFArrayGetValueAtIndex(data, New IntPtr(index))
                        
                        If handle <> IntPtr.Zero Then
                            windowInfo = New CGWindow()
                            
                            ' selectors equals selectors Or the bit only when that bit is already
                            ' set; with selectors 6 (OwnerName Or Bounds), 6 Or 1 is 7, so the
                            ' Number block is skipped and ID stays 0.
                            If (selectors = (selectors Or CGWindowSelectors.OwnerName)) Then
                                Dim ownerName As IntPtr = CG.CFDictionaryGetValue(handle, ownerNameKey)
                                
                                If ownerName <> IntPtr.Zero Then
                                    windowInfo.OwnerName = CG.CFStringToString(ownerName)
                                End If
                            End If
                            
                            If (selectors = (selectors Or CGWindowSelectors.Bounds)) Then
                                Dim bounds As IntPtr = CG.CFDictionaryGetValue(handle, boundsKey)
                                
                                If bounds <> IntPtr.Zero Then
                                    ' The ByRef out parameter writes the decoded rectangle
                                    ' straight into the Bounds field of the new CGWindow.
                                    CG.CGRectMakeWithDictionaryRepresentation(bounds, windowInfo.Bounds)
                                End If
                            End If
                            
                            If (selectors = (selectors Or CGWindowSelectors.Number)) Then
                                Dim number As IntPtr = CG.CFDictionaryGetValue(handle, numberKey)
                                
                                If number <> IntPtr.Zero Then
                                    ' Four bytes of unmanaged memory receive the 32-bit value, and
                                    ' Marshal.Copy then moves it into a one-element array.
                                    Dim full As IntPtr = Marshal.AllocHGlobal(4)
                                    
                                    Try
                                        If CG.CFNumberGetValue(number, CFNumberType.kCFNumberSInt32Type, full) Then
                                            Dim res As Integer() = New Integer(0) {}
                                            Marshal.Copy(full, res, 0, 1)
                                            windowInfo.ID = res(0)
                                        End If
                                    Finally
                                        Marshal.FreeHGlobal(full)
                                    End Try
                                End If
                            End If
                            
                            ' Entries are added even when no requested key was found, so the
                            ' result count equals the number of non-null array entries.
                            r.Add(windowInfo)
                        End If
                    Next
                    
                    CG.CFRelease(numberKey)
                    CG.CFRelease(boundsKey)
                    CG.CFRelease(ownerNameKey)
                End If
            End If
            
            ' The copied array is released only after every dictionary value has been read,
            ' because those values belong to it.
            CG.CFRelease(data)
        End If
        
        Return r.ToArray()
    End Function
    
    ''' <summary>
    ''' Pixel size, capture state and shielding window wrappers taking the same Integer display id
    ''' that MainDisplayID returns.
    ''' </summary>
    Public Shared Function PixelsWide(ByVal displayID As Integer) As Integer
        Return CGDisplayPixelsWide(displayID)
    End Function
    
    Public Shared Function PixelsHigh(ByVal displayID As Integer) As Integer
        Return CGDisplayPixelsHigh(displayID)
    End Function
    
    Public Shared Function IsCaptured(ByVal displayID As Integer) As Boolean
        Return CGDisplayIsCaptured(displayID)
    End Function
    
    Public Shared Function ShieldingWindowID(ByVal display As Integer) As Integer
        Return CGShieldingWindowID(display)
    End Function
    
    Public Shared Function ShieldingWindowLevel() As Integer
        Return CGShieldingWindowLevel()
    End Function
End Class
