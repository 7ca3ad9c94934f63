''' <summary>
''' None is the zero value, so an unset PitEventType means no pit event.
''' </summary>
Public Enum PitEventType
    None
    PitIn
    PitOut
End Enum

''' <summary>
''' Bit values match the Win32 RDW_ flags. Members combine with Or into one UInteger for the
''' RedrawWindow flags argument.
''' </summary>
<Flags> Public Enum RedrawWindowFlags As UInteger
    ''' <summary>
    ''' Invalidates the rectangle or region that you specify in lprcUpdate or hrgnUpdate.
    ''' You can set only one of these parameters to a non-NULL value. If both are NULL, RDW_INVALIDATE invalidates the entire window.
    ''' </summary>
    Invalidate = &H1

    ''' <summary>Causes the OS to post a WM_PAINT message to the window regardless of whether a portion of the window is invalid.</summary>
    InternalPaint = &H2

    ''' <summary>
    ''' Causes the window to receive a WM_ERASEBKGND message when the window is repainted.
    ''' Specify this value in combination with the RDW_INVALIDATE value; otherwise, RDW_ERASE has no effect.
    ''' </summary>
    [Erase] = &H4

    ''' <summary>
    ''' Validates the rectangle or region that you specify in lprcUpdate or hrgnUpdate.
    ''' You can set only one of these parameters to a non-NULL value. If both are NULL, RDW_VALIDATE validates the entire window.
    ''' This value does not affect internal WM_PAINT messages.
    ''' </summary>
    Validate = &H8

    ''' <summary>
    ''' Suppresses any pending internal WM_PAINT messages. WM_PAINT for invalid areas is not
    ''' affected.
    ''' </summary>
    NoInternalPaint = &H10

    ''' <summary>Suppresses any pending internal WM_ERASEBKGND messages.</summary>
    NoErase = &H20

    ''' <summary>Excludes child windows, if any, from the repainting operation.</summary>
    NoChildren = &H40

    ''' <summary>Includes child windows, if any, in the repainting operation.</summary>
    AllChildren = &H80

    ''' <summary>Causes the affected windows, which you specify by using the RDW_INVALIDATE and RDW_INTERNALPAINT values, to receive WM_NCPAINT and WM_ERASEBKGND messages before the function returns, if necessary.</summary>
    UpdateNow = &H100

    ''' <summary>
    ''' Causes the affected windows, which you specify by using the RDW_INVALIDATE and RDW_INTERNALPAINT values,
    ''' to receive WM_NCPAINT, WM_ERASEBKGND, and WM_PAINT messages before the RedrawWindow returns, if necessary.
    ''' </summary>
    EraseNow = &H200

    ''' <summary>
    ''' Causes WM_NCPAINT for any part of the non-client area that meets the update region. Use it
    ''' together with Invalidate.
    ''' </summary>
    Frame = &H400

    ''' <summary>
    ''' Suppresses WM_NCPAINT. Use it with Validate, and usually with NoChildren.
    ''' </summary>
    NoFrame = &H800
End Enum
