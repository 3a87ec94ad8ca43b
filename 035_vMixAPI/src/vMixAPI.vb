' Defines the plugin contract: a plugin's Open receives an IvMixAPI through which it sends
' commands, reads state and tally snapshots as value structures, and receives change events.
Option Strict On
Option Explicit On
Imports System.Collections.Specialized

Public Interface IvMixAPI

    Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)
    Event TallyChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' A NameValueCollection lets one key hold several values.
    ''' </summary>
    Sub Execute(ByVal cmd As NameValueCollection)

    Function GetState(ByVal withXML As Boolean) As vMixState

    Function GetTallys() As vMixTallys

End Interface

Public Interface IvMixPlugin

    Sub Open(ByVal api As IvMixAPI)

    Sub Close()

End Interface

''' <summary>
''' Copies of this structure share its array fields, so element changes show through every copy.
''' </summary>
Public Structure vMixState

    Public Output As Integer

    Public Preview As Integer

    Public Overlays() As Integer

    Public OverlaysOutput() As Integer

    Public OverlaysPreview() As Integer

    Public OutputMix() As Integer

    Public PreviewMix() As Integer

    Public Inputs As Integer

    Public FTB As Boolean

    Public XML As String

End Structure

Public Structure vMixTallys

    Public Output() As vMixTally

    Public Preview() As vMixTally

End Structure

Public Structure vMixTally

    Public InputNumber As Integer

    Public Key As Guid

    Public COMPort As String

    Public COMNumber As Integer

End Structure
