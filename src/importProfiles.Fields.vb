' Holds the form's shared state and its first handlers: the constructor picks a UI culture from
' config.ini before building controls, and the fields keep root and tip point lists, cut-outs,
' toolpaths, view and simulation state used across the partial class. The import buttons load a
' profile, measure the angle of its extrados and show it as washout. Any failure resets all data
' and rebuilds geometry and paths. Editing the tip washout rebuilds geometry, paths and the 3D
' view under a re-entry flag.
Imports System.Globalization
Imports System.Threading

Partial Public Class importProfiles
    Inherits Form

    Public Sub New()
        ' Récupération de la langue du fichier INI
        Dim cfg As New IniFile(Application.StartupPath & "\config.ini")
        Lang = cfg.Read("Settings", "Language", "EN")
        Dim CultureCode As String
        ' Any value other than "FR" falls back to en-US, so "DE" or "fr" in lower case both give
        ' English.
        If Lang = "FR" Then CultureCode = "fr-FR" Else CultureCode = "en-US"
        Dim culture As New CultureInfo(CultureCode)
        ' Both cultures are set before InitializeComponent so that localized resources and control
        ' texts load in the chosen language. CurrentCulture also changes number formatting, which
        ' is why the handlers below format and parse with the invariant culture.
        Thread.CurrentThread.CurrentCulture = culture
        Thread.CurrentThread.CurrentUICulture = culture
        InitializeComponent()
    End Sub

    Dim versionNumber As String = "WihoWi v1.13"
    Dim rootPoints As New List(Of Point3D)
    Dim tipPoints As New List(Of Point3D)
    Dim rootCutoutsOriginal As New List(Of List(Of Point3D))
    Dim tipCutoutsOriginal As New List(Of List(Of Point3D))
    Dim rootCutoutsExtradosOriginal As New List(Of List(Of Point3D))
    Dim tipCutoutsExtradosOriginal As New List(Of List(Of Point3D))

    Dim rootCutouts As New List(Of List(Of Point3D))
    Dim tipCutouts As New List(Of List(Of Point3D))
    Dim rootCutoutsExtrados As New List(Of List(Of Point3D))
    Dim tipCutoutsExtrados As New List(Of List(Of Point3D))

    Dim rootPointsOriginal As New List(Of Point3D)
    Dim tipPointsOriginal As New List(Of Point3D)

    Dim rootExtrados As New List(Of Point3D)
    Dim rootIntrados As New List(Of Point3D)
    Dim tipExtrados As New List(Of Point3D)
    Dim tipIntrados As New List(Of Point3D)

    Dim zoom3D As Double = 1.0
    Dim offset3D As New PointF(0, 0)
    Dim isDragging As Boolean = False
    Dim wingSpan As Double = 500
    Dim safety As Double = 5
    Dim pathRoot As New List(Of Point3D)()
    Dim pathTip As New List(Of Point3D)()

    Dim isFlippedY As Boolean = False
    Dim isFlippedX As Boolean = False
    Dim feedRateMode As String = "G94"
    Public profileSampling As Double = 0.1
    Dim GcodeSampling As Double = 0.15

    Private _isUpdating As Boolean = False
    Private _originalRootAngle As Double = 0.0

    Dim gcodePathG As New List(Of Point3D)
    Dim gcodePathD As New List(Of Point3D)

    Private WithEvents simTimer As New System.Windows.Forms.Timer()
    Dim currentStepIndex As Integer = 0
    Dim segmentDurationMs As Double = 0.0 ' Variable globale

    Dim currentGCodeIndex As Integer = 0
    Dim gcodeFeedrates As New List(Of Double)

    Dim rootDxfData As New WingDxfData()
    Dim tipDxfData As New WingDxfData()

    Dim syncRootExt As New List(Of Point3D)
    Dim syncTipExt As New List(Of Point3D)
    Dim syncRootInt As New List(Of Point3D)
    Dim syncTipInt As New List(Of Point3D)

    Dim lastSc As Double = 1.0
    Dim lastMinX As Double = 0, lastMinY As Double = 0
    Dim lastOffX As Double = 0, lastOffY As Double = 0

    Dim _isLoadingProject As Boolean = False
    Private isStockLocked As Boolean = False

    Private Sub btnImportRoot_Click(sender As Object, e As EventArgs) Handles btnImportRoot.Click

        Try
            HandleUniversalImport("Root")
            If rootExtrados IsNot Nothing AndAlso rootExtrados.Count > 1 Then

                ' The count check leaves the washout box unchanged when fewer than two extrados
                ' points exist.
                Dim angle = GetProfileAngle(rootExtrados)
                _originalRootAngle = angle
                ' The angle is written with one decimal and a dot whatever the UI culture, so 3.27
                ' shows as "3.3" even in French.
                txtRootWashout.Text = angle.ToString("F1", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception

            MessageBox.Show(My.Resources.Resource.inconsistencyDetected_ + vbCrLf +
                            My.Resources.Resource.ResetProfiles,
                            My.Resources.Resource._Error,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' After a failed import, clearing then recomputing geometry and paths keeps the view
            ' consistent with the emptied data rather than with partly loaded profiles.
            ClearAllData()
            ComputeGeometry()
            UpdateFinalPaths()

        End Try

        ' Puis on le force en lecture seule
        txtRootChord.ReadOnly = True
    End Sub

    Private Sub btnImportTip_Click(sender As Object, e As EventArgs) Handles btnImportTip.Click

        Try

            HandleUniversalImport("Tip")

            If tipExtrados IsNot Nothing AndAlso tipExtrados.Count > 1 Then

                Dim angle = GetProfileAngle(tipExtrados)
                _originalTipAngle = angle
                ' Because _isUpdating is false here, assigning this text fires
                ' txtTipWashout_TextChanged, which recomputes geometry and redraws.
                txtTipWashout.Text = angle.ToString("F1", System.Globalization.CultureInfo.InvariantCulture)

            End If

        Catch ex As Exception

            MessageBox.Show(My.Resources.Resource.inconsistencyDetected_ + vbCrLf +
                            My.Resources.Resource.ResetProfiles,
                            My.Resources.Resource._Error,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            ClearAllData()
            ComputeGeometry()
            UpdateFinalPaths()

        End Try

        ' Puis on le force en lecture seule
        txtTipChord.ReadOnly = True
        ' After a tip import the chord stays locked while the washout stays editable.
        txtTipWashout.ReadOnly = False

    End Sub

    Private _accumulatedDihedral As Double = 0.0

    Private Sub txtTipWashout_TextChanged(sender As Object, e As EventArgs) Handles txtTipWashout.TextChanged
        ' GARDE ANTI-BOUCLE
        If _isUpdating Then Return

        Dim newVal As Double
        ' Commas become dots before invariant parsing, so "2,5" and "2.5" both read as 2.5. Text
        ' that does not parse leaves geometry unchanged.
        If Double.TryParse(txtTipWashout.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, newVal) Then
            _isUpdating = True

            ComputeGeometry()
            UpdateFinalPaths()
            Draw3DView()

            _isUpdating = False
        End If
    End Sub
End Class
