' Designer-generated half of a Windows Forms dialog. It declares the form's controls as Friend
' WithEvents fields, so Handles clauses in the same class can attach event handlers to them. It
' also holds private fields that keep state between events. Dispose is overridden so the
' designer's component container is released along with the form.
Imports System.Drawing.Drawing2D
Imports IxMilia.Dxf
Imports Microsoft.VisualBasic.ApplicationServices
Imports WiHoWi.StorageModule
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit dispose, because during finalization
            ' other managed objects may already be gone; the Nothing check covers a container that
            ' was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base Form still releases its own resources even if
            ' disposing a component throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtRootChord As TextBox
    Friend WithEvents txtTipChord As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents txtTemperature As TextBox
    Friend WithEvents btnPlay As Button
    Friend WithEvents Panel2 As Panel
    Friend WithEvents txtSafety As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents txtEntryAngle As TextBox
    Friend WithEvents Label17 As Label
    Friend WithEvents txtExitAngle As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents txtEntryLength As TextBox
    Friend WithEvents Label19 As Label
    Friend WithEvents txtExitLength As TextBox
    Friend WithEvents Label20 As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label21 As Label
    Friend WithEvents Panel4 As Panel
    Friend WithEvents txtTipWashout As TextBox
    Friend WithEvents Label22 As Label
    Friend WithEvents btFind As Button
    Friend WithEvents Panel5 As Panel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents txtRootWashout As TextBox
    Friend WithEvents Label23 As Label
    Friend WithEvents btLockStock As Button
    Friend WithEvents btTipToRoot As Button
    Friend WithEvents Label24 As Label
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Label25 As Label

    Private lastMousePos As Point
    Private _originalTipAngle As Double

    ''' <summary>
    ''' A DateTime field holds DateTime.MinValue until it is assigned, so an elapsed time measured
    ''' from it before then would be huge.
    ''' </summary>
    Private stepStartTime As DateTime
    ' Variables globales pour les deux axes
    Private pStartG, pEndG As Point3D
    Private pStartD, pEndD As Point3D

    Private Lang As String
    ''' <summary>
    ''' The list is Nothing until one is assigned, so code reading it must set or check it first.
    ''' </summary>
    Private selectedCutout As List(Of Point3D)
End Class
