Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' The program's dialog: the updates to run, a progress bar, OK and Cancel. Sub Main loads the
''' settings from MapsPath.txt and shows it.
''' </summary>
Friend Class frmUpdateHydro
  Inherits System.Windows.Forms.Form

  ' the settings read from MapsPath.txt, with the updates chosen here
  Private m_InputParams As CInputParams
  ' True while OK runs the updates, so that Cancel stops them instead of closing the dialog
  Private m_blnRunning As Boolean

#Region " Windows Form Designer generated code "

  Friend WithEvents chkLandUse As System.Windows.Forms.CheckBox
  Friend WithEvents chkSoils As System.Windows.Forms.CheckBox
  Friend WithEvents chkTc As System.Windows.Forms.CheckBox
  Friend WithEvents chkSubBasins As System.Windows.Forms.CheckBox
  Friend WithEvents chkRainfall As System.Windows.Forms.CheckBox
  Friend WithEvents pbUpdate As System.Windows.Forms.ProgressBar
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button

  Private Sub InitializeComponent()
    Me.chkLandUse = New System.Windows.Forms.CheckBox
    Me.chkSoils = New System.Windows.Forms.CheckBox
    Me.chkTc = New System.Windows.Forms.CheckBox
    Me.chkSubBasins = New System.Windows.Forms.CheckBox
    Me.chkRainfall = New System.Windows.Forms.CheckBox
    Me.pbUpdate = New System.Windows.Forms.ProgressBar
    Me.btnOK = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'chkLandUse
    '
    Me.chkLandUse.Location = New System.Drawing.Point(16, 12)
    Me.chkLandUse.Size = New System.Drawing.Size(260, 24)
    Me.chkLandUse.Text = "Update land use"
    '
    'chkSoils
    '
    Me.chkSoils.Location = New System.Drawing.Point(16, 40)
    Me.chkSoils.Size = New System.Drawing.Size(260, 24)
    Me.chkSoils.Text = "Update soils"
    '
    'chkTc
    '
    Me.chkTc.Location = New System.Drawing.Point(16, 68)
    Me.chkTc.Size = New System.Drawing.Size(260, 24)
    Me.chkTc.Text = "Update Tc"
    '
    'chkSubBasins
    '
    Me.chkSubBasins.Location = New System.Drawing.Point(16, 96)
    Me.chkSubBasins.Size = New System.Drawing.Size(260, 24)
    Me.chkSubBasins.Text = "Update sub basins"
    '
    'chkRainfall
    '
    Me.chkRainfall.Location = New System.Drawing.Point(16, 124)
    Me.chkRainfall.Size = New System.Drawing.Size(260, 24)
    Me.chkRainfall.Text = "Update rainfall"
    '
    'pbUpdate
    '
    Me.pbUpdate.Location = New System.Drawing.Point(16, 160)
    Me.pbUpdate.Size = New System.Drawing.Size(260, 20)
    '
    'btnOK
    '
    Me.btnOK.Location = New System.Drawing.Point(112, 196)
    Me.btnOK.Size = New System.Drawing.Size(75, 25)
    Me.btnOK.Text = "OK"
    '
    'btnCancel
    '
    Me.btnCancel.Location = New System.Drawing.Point(201, 196)
    Me.btnCancel.Size = New System.Drawing.Size(75, 25)
    Me.btnCancel.Text = "Cancel"
    '
    'frmUpdateHydro
    '
    Me.ClientSize = New System.Drawing.Size(292, 236)
    Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkLandUse, Me.chkSoils, Me.chkTc, _
        Me.chkSubBasins, Me.chkRainfall, Me.pbUpdate, Me.btnOK, Me.btnCancel})
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Update Hydro"
    Me.ResumeLayout(False)
  End Sub

#End Region

  ' ----------------------------------------------------------------------
  ' Start: load MapsPath.txt and show the dialog.
  ' ----------------------------------------------------------------------
  <STAThread()> _
  Friend Shared Sub Main()

    ' LoadData fills this object and the form keeps the same instance, so the choices made in the
    ' dialog are seen by ValidateSpRefs and the updates.
    Dim InputParams As New CInputParams

    ' The log goes to UpdateHydro.log beside the program.
    g_CLogMessage = New cvlGIS.CLogMessage("UpdateHydro.frmUpdateHydro.Main", "UpdateHydro", _
                                           My.Application.Info.DirectoryPath)
    ' The check just after LoadData reads failure from this flag, so it has to start True.
    g_blnNoErrors = True
    LoadData(InputParams)
    If g_blnNoErrors = False Then
      MsgBox("The settings could not be read from MapsPath.txt." & vbCrLf & _
             "Please see the log file " & LogFileName() & ".", _
             MsgBoxStyle.Exclamation, "Update Hydro")
      ' On failure the dialog is never shown and the program ends here.
      Exit Sub
    End If
    ' Application.Run returns only when the dialog closes, so Main and the program end with it.
    Application.Run(New frmUpdateHydro(InputParams))

  End Sub

  Friend Sub New(ByVal InputParams As CInputParams)
    MyBase.New()
    InitializeComponent()
    m_InputParams = InputParams
    ' StartPosition is Manual, set by InitializeComponent, so the form opens at this point rather
    ' than where Windows would place it; the check boxes below exist only after that call.
    Me.Location = New System.Drawing.Point(InputParams.DialogLeftX, InputParams.DialogTopY)
    chkLandUse.Checked = InputParams.UpdateLandUse
    chkSoils.Checked = InputParams.UpdateSoils
    chkTc.Checked = InputParams.UpdateTc
    chkSubBasins.Checked = InputParams.UpdateSubBasins
    chkRainfall.Checked = InputParams.UpdateRain
  End Sub

  ''' <summary>
  ''' Joins the log object's path and its category plus ".log", the file named in both error
  ''' messages.
  ''' </summary>
  Private Shared Function LogFileName() As String
    Return System.IO.Path.Combine(g_CLogMessage.LogPath, g_CLogMessage.LogCategory & ".log")
  End Function

  ' ----------------------------------------------------------------------
  ' OK: check the spatial references, then run the checked updates in order.
  ' ----------------------------------------------------------------------
  Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

    ' The boxes are copied back first, so ValidateSpRefs and every update see the current choices
    ' rather than those read at start.
    With m_InputParams
      .UpdateLandUse = chkLandUse.Checked
      .UpdateSoils = chkSoils.Checked
      .UpdateTc = chkTc.Checked
      .UpdateSubBasins = chkSubBasins.Checked
      .UpdateRain = chkRainfall.Checked
    End With
    ' Both flags are reset on each click, so an error or Cancel in an earlier run does not stop
    ' this one.
    g_blnNoErrors = True
    g_blnCancelled = False

    ' ValidateSpRefs has told the user why when it returns False.
    If ValidateSpRefs(m_InputParams) = False Then Exit Sub

    ' Each update runs only while none before it has failed or been cancelled.
    m_blnRunning = True
    ' Land use runs first, so only its own box decides it; each later step also needs
    ' g_blnNoErrors to be still True.
    If m_InputParams.UpdateLandUse = True Then UpdateLandUse(m_InputParams, pbUpdate)
    If m_InputParams.UpdateSoils = True And g_blnNoErrors = True Then UpdateSoils(m_InputParams, pbUpdate)
    If m_InputParams.UpdateTc = True And g_blnNoErrors = True Then UpdateTc(m_InputParams, pbUpdate)
    If m_InputParams.UpdateSubBasins = True And g_blnNoErrors = True Then UpdateSubBasins(m_InputParams, pbUpdate)
    If m_InputParams.UpdateRain = True And g_blnNoErrors = True Then UpdateRainfall(m_InputParams, pbUpdate)
    ' Cleared after the last step so that Cancel closes the dialog again.
    m_blnRunning = False

    ' The message depends on g_blnNoErrors alone; g_blnCancelled is not read here.
    If g_blnNoErrors = True Then
      MsgBox("The update completed.", MsgBoxStyle.Information, "Update Hydro")
    Else
      MsgBox("The update did not complete." & vbCrLf & _
             "Please see the log file " & LogFileName() & ".", _
             MsgBoxStyle.Exclamation, "Update Hydro")
    End If

  End Sub

  ' ----------------------------------------------------------------------
  ' Cancel: stop a run after its current sub basin, or else close the dialog.
  ' ----------------------------------------------------------------------
  Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

    ' During a run Cancel only raises the flag and leaves the dialog open.
    If m_blnRunning = True Then
      g_blnCancelled = True
    Else
      ' Closing the dialog ends Application.Run in Main, and so the program.
      Me.Close()
    End If

  End Sub

End Class
