Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Sockets
Imports GMap.NET

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Map
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is still disposed even if disposing the component
        ' list throws.
        Try
            ' Components are released only on an explicit Dispose call, never on the finalizer
            ' path, and only if the designer created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Greyline
    Private customTooltip As CustomTooltipForm
    Public outputBitmap As Bitmap


    ' ISS

    'Prop
    Private pnlPropLoading As Panel
    Private lblPropLoading As Label

    Private Const AuroraMinimumDisplayProbability As Integer = 5
    Private Const ZoomStep As Double = 0.3

    ' For distinguishing between clicks and drags, track the mouse position.
    Private Const dragThreshold As Integer = 5
    Private lastDragPoint As Point

    Private debugCounter As Integer

    ' Counter Buffer

    ' Beam

    Private Shared ReadOnly mapRenderLock As New Object() ' Shared so all instances will share the lock.

    ' Create a dictionary to store the cache keys
    Private Shared BeamPointCache As New ConcurrentDictionary(Of String, (List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF)))


End Class
