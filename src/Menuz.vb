Imports GTA
Imports System.Drawing

''' <summary>
''' A small on-screen menu, the tower's armor selector: a title, the additional description lines
''' (what is selected) and the description lines (the keys). Lines are kept by key, in the order
''' each key was first set, so an update replaces a line in place.
''' </summary>
Public Class Menuz
    Public bMenuON As Boolean = False
    Private title As String
    Private descriptionKeys As New List(Of String)
    Private descriptions As New Dictionary(Of String, String)
    Private additionalKeys As New List(Of String)
    Private additionalDescriptions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Opacity of the menu; it fades in over the ticks after Show.
    ''' </summary>
    Private alpha As Integer = 0
    Private myNatives As New SomeNativeCalls

    Public Sub New(ByVal sTitle As String)
        title = sTitle
    End Sub

    Public Sub Show()
        bMenuON = True
        alpha = 0
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    Public Sub updateDescription(ByVal key As String, ByVal text As String)
        If Not descriptions.ContainsKey(key) Then descriptionKeys.Add(key)
        descriptions(key) = text
    End Sub

    Public Sub updateAdditionalDescription(ByVal key As String, ByVal text As String)
        If Not additionalDescriptions.ContainsKey(key) Then additionalKeys.Add(key)
        additionalDescriptions(key) = text
    End Sub

    ''' <summary>
    ''' Runs with the script's tick: fades the menu in by a tenth per tick while it is on.
    ''' </summary>
    Public Sub main_tick()
        If bMenuON AndAlso alpha < 255 Then
            alpha = Math.Min(255, alpha + 26)
        End If
    End Sub

    ''' <summary>
    ''' Draws the menu while it is on, at the right side of the screen.
    ''' </summary>
    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Exit Sub
        Dim w As Double = myNatives.getWidthCoef()
        Dim h As Double = myNatives.getHeightCoef()
        Dim lines As Integer = 1 + additionalKeys.Count + descriptionKeys.Count
        g.DrawRectangle(1400 * w, (60 + lines * 15) * h, 460 * w, (lines * 30 + 20) * h, Color.FromArgb(alpha * 150 \ 255, 0, 0, 0))
        Dim y As Double = 60
        g.DrawText(title, 1190 * w, y * h, Color.FromArgb(alpha, 0, 200, 255))
        For Each key As String In additionalKeys
            y += 30
            g.DrawText(additionalDescriptions(key), 1190 * w, y * h, Color.FromArgb(alpha, 255, 255, 255))
        Next
        For Each key As String In descriptionKeys
            y += 30
            g.DrawText(descriptions(key), 1190 * w, y * h, Color.FromArgb(alpha, 173, 216, 230))
        Next
    End Sub
End Class
