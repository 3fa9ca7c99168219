Option Explicit On

''' <summary>
''' The settings that LoadData reads from MapsPath.txt, and the updates chosen in the dialog.
''' </summary>
Friend Class CInputParams

  Public Property MajorBasinId() As String
  Public Property OutputFolderPath() As String
  Public Property ProjectionFolderPath() As String
  Public Property ProjectionFileName() As String
  Public Property LandUseFolderPath() As String
  Public Property LandUseShapefileName() As String
  Public Property SoilsFolderPath() As String
  Public Property SoilsShapefileName() As String
  Public Property TcFolderPath() As String
  Public Property TcShapefileName() As String
  Public Property SubBasinsFolderPath() As String
  Public Property SubBasinsShapefileName() As String
  Public Property RainFolderPath() As String
  Public Property RainShapefileName() As String
  Public Property LandUseField() As String
  Public Property SoilsField() As String
  Public Property TcField() As String
  Public Property SubBasinsField() As String
  Public Property RainField() As String
  ''' <summary>
  ''' The five Update flags set the check boxes' starting state, and btnOK_Click overwrites them
  ''' with the boxes' state before ValidateSpRefs and the updates read them.
  ''' </summary>
  Public Property UpdateLandUse() As Boolean
  Public Property UpdateSoils() As Boolean
  Public Property UpdateTc() As Boolean
  Public Property UpdateSubBasins() As Boolean
  Public Property UpdateRain() As Boolean
  ''' <summary>
  ''' This is the screen point, in pixels, of the dialog's top-left corner. The form's StartPosition
  ''' is Manual, so the dialog opens exactly here.
  ''' </summary>
  Public Property DialogLeftX() As Integer
  Public Property DialogTopY() As Integer

End Class
