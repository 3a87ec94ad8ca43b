''' <summary>
''' Provides event arguments to callers of property changed events
''' </summary>
Public Class GraphicsPropertyEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' The property that triggered the event
    ''' </summary>
    Public [Property] As GraphicsProperty

    ''' <summary>
    ''' The sub property that trigger the event if applicable
    ''' </summary>
    Public SubProperty As GraphicsPropertyEventArgs

    ''' <summary>
    ''' The source that triggered the event
    ''' </summary>
    Public Source As IChangeSource

    ''' <summary>
    ''' Create a new property changed event arguments object
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperty, ByVal src As IChangeSource)
        [Property] = p
        Source = src
        SubProperty = Nothing
    End Sub

    ''' <summary>
    ''' Creates a new property changed event arguments object
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperty)
        [Property] = p
        Source = Nothing
        SubProperty = Nothing
    End Sub

    ''' <summary>
    ''' Creates a new property changed event arguments object
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperty, ByVal sb As GraphicsPropertyEventArgs)
        ' Property is this level's property, and SubProperty is the event from the level below.
        ' Source is taken from the innermost level. With a Nothing sb, both stay Nothing.
        [Property] = p
        If sb Is Nothing = False Then
            Source = sb.Source
            SubProperty = sb
        End If
    End Sub

    ''' <summary>
    ''' Returns the first sub-property
    ''' </summary>
    Public Function GetProperty() As GraphicsProperty
        ' Follows SubProperty down to the innermost property, the one whose value changed.
        If SubProperty Is Nothing = True Then
            Return [Property]
        Else
            Return SubProperty.GetProperty
        End If
    End Function

    ''' <summary>
    ''' Return the full property list name
    ''' </summary>
    Public Function GetSourceName(Optional ByRef p As GraphicsProperty = Nothing) As String
        ' Builds a dotted path from outermost to innermost and returns the innermost property
        ' through p. For example, "Shape" wrapping "Opacity" gives "Shape.Opacity".
        If SubProperty Is Nothing = True Then
            p = [Property]
            Return p.Name
        Else
            Return [Property].Name & "." & SubProperty.GetSourceName(p)
        End If
    End Function

End Class

''' <summary>
''' Provides a definition for a single property
''' </summary>
Public Class GraphicsProperty
    Inherits GraphicsBase
    Implements IChangeEvent

    Private m_Name As String
    Private m_Value As Object
    Private m_DefaultValue As Object
    Private m_Parent As IChangeEvent
    Private m_Type As Type
    Private m_PreviousValue As Object
    Private m_DynamicValue As Object
    Private WithEvents m_ChangeSource As IChangeSource
    ''' <summary>
    ''' When True, a value from a change source also overwrites the static value. It is then saved
    ''' to XML and survives the source going inactive.
    ''' </summary>
    Private m_StaticOnly As Boolean = False

    Public Property StaticOnly() As Boolean
        Get
            Return m_StaticOnly
        End Get
        Set(ByVal value As Boolean)
            m_StaticOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Create a new static property
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperties, ByVal name As String, ByVal value As Object)
        m_Parent = p
        m_Name = name
        m_Value = value

        ' Cloneable values keep a separate instance as the default, so IsDefault compares against
        ' the initial value rather than the live object.
        If TypeOf value Is ICloneable Then
            Dim c As ICloneable = CType(value, ICloneable)
            m_DefaultValue = c.Clone
        Else
            m_DefaultValue = value
        End If

        ' This overload needs a non-Nothing value, because its Type comes from the value itself.
        m_Type = m_Value.GetType
        ' A value that implements IChangeEvent reports its changes through this property.
        ConfigureParent(m_Value)
    End Sub

    ''' <summary>
    ''' Create a new dynamic property
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperties, ByVal name As String, ByVal t As Type)
        m_Parent = p
        m_Name = name
        m_Value = Nothing
        m_DynamicValue = Nothing
        ' A dynamic property has no default, so IsDefault stays True until a value is assigned.
        m_Type = t
    End Sub

    ''' <summary>
    ''' Returns the name of this property
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the current value of this object
    ''' </summary>
    Public Property Value() As Object
        Get
            ' While a change source is attached, the source's value is returned; StaticValue still
            ' returns the stored value.
            If m_ChangeSource Is Nothing = False Then
                Return m_DynamicValue
            Else
                Return m_Value
            End If
        End Get
        Set(ByVal value As Object)
            SetValue(value, Nothing, False)
        End Set
    End Property

    ''' <summary>
    ''' Return the static value of the property
    ''' </summary>
    Public ReadOnly Property StaticValue() As Object
        Get
            Return m_Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the default property value
    ''' </summary>
    Public ReadOnly Property DefaultValue() As Object
        Get
            Return m_DefaultValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the object type
    ''' </summary>
    Public ReadOnly Property Type() As Type
        Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the current property value
    ''' is the same as what it was when first set
    ''' </summary>
    Public Function IsDefault() As Boolean
        If m_DefaultValue Is Nothing = True Then
            If m_Value Is Nothing = True Then
                Return True
            Else
                Return False
            End If
        Else
            ' With Object operands, this comparison is resolved at run time from the values'
            ' types.
            If m_Value = m_DefaultValue Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Set the current value of this object as its default value
    ''' </summary>
    Public Overloads Sub SetAsDefault()
        ' The default becomes the current instance itself, not a clone.
        m_DefaultValue = m_Value
    End Sub

    ''' <summary>
    ''' Returns the Previous value
    ''' </summary>
    Public ReadOnly Property PreviousValue() As Object
        Get
            Return m_PreviousValue
        End Get
    End Property

    ''' <summary>
    ''' Set the value of this object
    ''' </summary>
    Public Sub SetValue(ByVal value As Object, ByVal src As IChangeSource, Optional ByVal skipEvent As Boolean = False)
        ' A non-Nothing src marks a dynamic update, which leaves the static value alone unless
        ' StaticOnly is set.
        If src Is Nothing = False Then
            'Switch to dynamic mode
            If ValueEquals(m_DynamicValue, value) = False Then
                'Set the new value
                DisposeDynamicValue()
                m_DynamicValue = value
                'If we just want static values then change the regular value too
                If m_StaticOnly = True Then m_Value = m_DynamicValue
                'Set the change source
                m_ChangeSource = src
                'Configure parent if needed
                ConfigureParent(m_DynamicValue)
                'Do event if changed
                If skipEvent = False Then DoPropertyChanged(src)
            Else
                'If we have the same property value and instance then skip
                ' otherwise assume that the producer has changed the value 
                ' of the end object
                If m_DynamicValue Is value = False Then
                    'Receiver will have disposed the value
                    'already so just forget about it
                    DisposeValue(value)
                    ' The incoming object equals the current value but is a different instance, so
                    ' it is disposed and dropped. Callers hand over ownership of what they pass
                    ' in.
                    Exit Sub
                End If
            End If
        Else
            ' In a static update, the previous value is disposed before being replaced, so only
            ' one earlier value is kept. After setting A, B, then C, A has been disposed and
            ' PreviousValue is B.
            If ValueEquals(m_Value, value) = False Then
                'Dispose of previous value
                If Not (m_PreviousValue Is m_DefaultValue OrElse m_PreviousValue Is m_DynamicValue) Then DisposeValue(m_PreviousValue)
                'Update previous value
                m_PreviousValue = m_Value
                'Set the new value
                m_Value = value
                'If not attached to a dynamic property source
                'update the dynamic value to be the same as it's static value
                If m_ChangeSource Is Nothing = True Then m_DynamicValue = value
                'Configure parent if needed
                ConfigureParent(m_Value)
                'Do event if changed
                If skipEvent = False Then DoPropertyChanged(Nothing)
            Else
                'If we have the same property value and instance then skip
                ' otherwise assume that the producer has changed the value 
                ' of the end object
                If m_Value Is value = False Then
                    'Receiver will have disposed the value
                    'already so just forget about it
                    DisposeValue(value)
                    ' Same ownership rule as the dynamic branch: an equal but distinct instance is
                    ' disposed and ignored.
                    Exit Sub
                End If
            End If
        End If
    End Sub

    Public ReadOnly Property CurrentChangeSource() As IChangeSource
        Get
            Return m_ChangeSource
        End Get
    End Property

    ''' <summary>
    ''' Compare values
    ''' </summary>
    Public Shared Function ValueEquals(ByVal a As Object, ByVal b As Object) As Boolean
        ' Nothing equals only Nothing; otherwise the late-bound = compares the values.
        If a Is Nothing = True Then
            If b Is Nothing = True Then
                Return True
            Else
                Return False
            End If
        Else
            If b Is Nothing = True Then
                If a Is Nothing = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                If a = b Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Configure a supplied property value
    ''' </summary>
    Private Sub ConfigureParent(ByVal value As Object)
        'Set callback chain where applicable
        If value Is Nothing = False AndAlso TypeOf value Is IChangeEvent Then
            ' Re-parents the value to this property. Its events then arrive via
            ' IChangeEvent_OnPropertyChanged and gain this property as an outer level.
            CType(value, IChangeEvent).SetParent(Me)
        End If
    End Sub

    ''' <summary>
    ''' Event to callback to parent of the property
    ''' </summary>
    Private Sub DoPropertyChanged(ByVal c As IChangeSource)
        'Callback changing event to the parent object
        If m_Parent Is Nothing = False Then
            ' c is recorded as the Source, so receivers can tell source-driven updates from direct
            ' sets, where it is Nothing.
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me, c))
        End If
    End Sub

    ''' <summary>
    ''' Callback for raising property changed events
    ''' </summary>
    Private Sub IChangeEvent_OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        If m_Parent Is Nothing = False Then
            ' Wraps the child's arguments with this property, so the dotted name grows by one
            ' level per hop.
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me, e))
        End If
    End Sub

    ''' <summary>
    ''' Assigns the callback interface for raising property changed events
    ''' </summary>
    Private Sub IChangeEvent_SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub

    ''' <summary>
    ''' Compare inequality
    ''' </summary>
    Public Overloads Shared Operator <>(ByVal x As GraphicsProperty, ByVal y As GraphicsProperty) As Boolean
        If x = y Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Compare equality
    ''' </summary>
    Public Overloads Shared Operator =(ByVal x As GraphicsProperty, ByVal y As GraphicsProperty) As Boolean
        ' Both operands must be non-Nothing. Compares name and current Value, which is the dynamic
        ' value while a source is attached.
        If x.Name = y.Name AndAlso x.Value = y.Value Then
            Return True
        Else
            Return False
        End If
    End Operator

    ''' <summary>
    ''' Occurs when the change source is no longer active
    ''' </summary>
    Private Sub m_ChangeSource_ActiveChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ChangeSource.ActiveChanged
        ' Acts only when the source reports it became inactive. The property then shows its static
        ' value again.
        If m_ChangeSource.IsActive() = False Then
            'Reset back to static value mode
            DisposeDynamicValue()
            m_DynamicValue = m_Value
            ' Clearing the WithEvents field also detaches the ActiveChanged handler.
            m_ChangeSource = Nothing
            'Raise changed method if this is the last change in this loop
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me))
        End If
    End Sub

    ''' <summary>
    ''' Dispose of internal members
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        DisposeDynamicValue()
        If m_DefaultValue Is m_Value OrElse m_DefaultValue Is m_PreviousValue Then m_DefaultValue = Nothing
        DisposeValue(m_Value)
        DisposeValue(m_PreviousValue)
        DisposeValue(m_DefaultValue)
        m_ChangeSource = Nothing
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' v is ByRef, so the caller's field or variable is set to Nothing after disposal, leaving no
    ''' handle for a second Dispose through it.
    ''' </summary>
    Private Sub DisposeValue(ByRef v As Object)
        If v Is Nothing = False Then
            'Dispose if required
            If TypeOf v Is IDisposable Then
                CType(v, IDisposable).Dispose()
            End If
            v = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Dispose the dynamic value unless another field still holds the same instance
    ''' </summary>
    Private Sub DisposeDynamicValue()
        If m_DynamicValue Is m_Value OrElse m_DynamicValue Is m_PreviousValue OrElse m_DynamicValue Is m_DefaultValue Then Exit Sub
        DisposeValue(m_DynamicValue)
    End Sub
End Class
