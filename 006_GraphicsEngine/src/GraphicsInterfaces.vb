' Declares the contracts the engine's parts are written against: change notification, active-state
' sources, tickers, drawable objects, fonts, fills, logging, tasks and named data sets of
' string-valued items. The ticker, object, font and fill contracts extend IGraphicsInterface, so a
' data item can hand any of them back through one GetInterface call. A data set looks up its items
' by name.
#Region "Interfaces"
Public Interface IChangeEvent

    Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
    Sub SetParent(e As IChangeEvent)

End Interface

Public Interface IChangeSource
    Function IsActive() As Boolean
    Event ActiveChanged(sender As Object, e As System.EventArgs)
End Interface

Public Interface IGraphicsTicker
    Inherits IGraphicsInterface

    Property Type() As GraphicsTickerType
    Property Direction() As GraphicsTickerDirection
    Property Speed() As Single

End Interface

Public Interface IGraphicsObject
    Inherits IGraphicsInterface

    Property Visible() As Boolean
    Property Dimensions() As GraphicsVector
    Property Location() As GraphicsVector
    Property ZIndex() As Integer

End Interface

Public Interface IGraphicsLogWriter
    Sub Write(s As GraphicsLoggingSeverity, message As String)
End Interface

Public Interface IGraphicsTask

    Sub Process()

End Interface

Public Interface IGraphicsFont
    Inherits IGraphicsInterface

#Region "Properties"

    Property Name() As String
    Property Size() As Single
    Property Style() As GraphicsFontStyle
    ''' <summary>
    ''' As the Default property, it lets an IGraphicsFont value be indexed directly by a decoration
    ''' location to read or switch that decoration.
    ''' </summary>
    Default Property Decorations(ByVal d As GraphicsTextDecorationLocation) As Boolean
    Property FillColor() As ColorF
#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns concrete GraphicsFontBase objects, not IGraphicsFont.
    ''' </summary>
    Function GetDisplayFonts() As GraphicsFontBase()
    Property Weight() As GraphicsFontWeight
    Property Stretch() As GraphicsFontStretch
    Property LineSpacing() As Single
    Property LetterSpacing() As Single
#End Region

End Interface

Public Interface IGraphicsFill
    Inherits IGraphicsInterface

    Property FillType() As GraphicsBrushType

End Interface

Public Interface IGraphicsDataItem

    ReadOnly Property Name() As String
    ReadOnly Property Type() As GraphicsDataType
    ReadOnly Property Flags() As GraphicsDataFlags
    Property Value() As String
    Sub SetInitialValue(v As String)
    ''' <summary>
    ''' Given a System.Type, it returns the match typed as the shared IGraphicsInterface base.
    ''' </summary>
    Function GetInterface(ByVal t As System.Type) As IGraphicsInterface

End Interface

Public Interface IGraphicsData

    ReadOnly Property Name() As String
    Function GetItem(ByVal name As String) As IGraphicsDataItem
    Function GetNames() As String()
    Sub BeginUpdate()
    Sub EndUpdate()
    ReadOnly Property Waiting() As Boolean
    ReadOnly Property HasChanges() As Boolean
    ReadOnly Property EventsEnabled() As Boolean

End Interface
#End Region
