' Reads run settings from a text file next to the executable and checks that the chosen shapefiles
' share a spatial reference. It then updates hydrologic attributes: land use, soils and rainfall
' polygons are overlaid on sub basin polygons to build per-sub-basin area tables, Tc lines get
' their length and containing-basin IDs, and sub basin polygons get their area. Each Update
' routine opens its shapefiles and runs its matching Validate routine, which also records in a
' module flag whether the code field is numeric. It then builds a DBF table through a Setup
' routine, fills it through a buffered insert cursor, flushes it, and calls SumRemoveDuplicates to
' merge rows that share a sub basin and a code. No routine rethrows: failures are logged through
' g_CLogMessage and reported only by clearing g_blnNoErrors.
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Holds the state shared by every routine. g_CLogMessage must be assigned before any routine runs,
''' because each one logs through it first. g_blnNoErrors is only ever set to False here, by every
''' catch block and every failed validation, so the caller has to set it True before a run and test
''' it afterwards. The three private numeric flags carry a validation result forward into table
''' creation, row writing and duplicate merging, so a Validate routine must run before the matching
''' Setup and Update work.
''' </summary>
Module modUpdateHydro

  ' for error logging, to be used in all modules
  Friend g_CLogMessage As cvlGIS.CLogMessage

  ' global constants
  Private Const m_strMapsPath As String = "MapsPath.txt"

  ' global variables
  Friend g_blnNoErrors As Boolean
  ''' <summary>
  ''' True when the configured land use code field is Double or Single, False when it is String.
  ''' Only ValidateLandUse sets it. SetupLandUseFields reads it to choose the LuCode column type,
  ''' UpdateLandUse to choose which variable holds each code, and SumRemoveDuplicates to decide
  ''' whether the code is quoted in a where clause. The flag keeps its last value between runs, so
  ''' ValidateLandUse must run before each of these.
  ''' </summary>
  Private m_blnLandUseFieldIsNumeric As Boolean
  ''' <summary>
  ''' Same role for the soils code field. ValidateSoils writes it; SetupSoilFields, UpdateSoils and
  ''' the Soils branch of SumRemoveDuplicates read it.
  ''' </summary>
  Private m_blnSoilsFieldIsNumeric As Boolean
  ''' <summary>
  ''' Same role for the rainfall code field. ValidateRainfall writes it; SetupRainfallFields,
  ''' UpdateRainfall and the Rainfall branch of SumRemoveDuplicates read it.
  ''' </summary>
  Private m_blnRainfallFieldIsNumeric As Boolean
  ''' <summary>
  ''' Read but never set in this module. UpdateSoils and UpdateSubBasins test it once per feature
  ''' and stop early when it is True. The land use, rainfall, Tc and duplicate-merging loops do not
  ''' look at it.
  ''' </summary>
  Friend g_blnCancelled As Boolean

  ' constant field names
  Private Const m_strBasinId As String = "BasinId"
  ''' <summary>
  ''' Sub basin ID column in every temporary table. SumRemoveDuplicates filters on this exact name,
  ''' so each Setup routine must create a column with this name.
  ''' </summary>
  Private Const m_strSubBasinId As String = "SubBasinId"
  ''' <summary>
  ''' Code column of the land use table. UpdateLandUse passes this name to SumRemoveDuplicates as
  ''' the field whose repeated values are merged per sub basin.
  ''' </summary>
  Const m_strLuCode As String = "LuCode"
  ''' <summary>
  ''' Area column of the temporary tables. It is also the sub basins shapefile field that
  ''' UpdateSubBasins overwrites, which ValidateSubBasins requires to be Double or Single there.
  ''' </summary>
  Private Const m_strAreaSF As String = "AreaSF"
  ''' <summary>
  ''' Code column of the soils table, passed to SumRemoveDuplicates as the merge key alongside the
  ''' sub basin ID.
  ''' </summary>
  Const m_strSoilCode As String = "SoilCode"
  ''' <summary>
  ''' Tc shapefile field that receives each line's length. ValidateTc requires it to exist and to be
  ''' Double or Single.
  ''' </summary>
  Private Const m_strLength As String = "Length"
  ''' <summary>
  ''' Optional source field. When a land use or rainfall shapefile has a field with this name, its
  ''' value is carried into a fifth column of the temporary table, converted to the same type.
  ''' </summary>
  Const m_strSupplement As String = "Supplement"
  ''' <summary>
  ''' Code column of the rainfall table, passed to SumRemoveDuplicates as the merge key.
  ''' </summary>
  Const m_strRainCode As String = "RainCode"

  ' constant table and shapefile names
  Const m_strTempLuData As String = "TempLuData"
  ''' <summary>
  ''' Names of the DBF tables created in the output folder. There is one per overlay type, so the
  ''' land use, soils and rainfall runs never share a table.
  ''' </summary>
  Const m_strTempSoilData As String = "TempSoilData"
  Const m_strTempRainData As String = "TempRainData"

#Region "Load saved data from MapsPath.txt."
  ' ----------------------------------------------------------------------
  ' Load saved data from MapsPath.txt.
  ' ----------------------------------------------------------------------
  Friend Sub LoadData(ByRef InputParams As CInputParams)

    ' Reads the settings file from the running executable's folder in a fixed order and stores
    ' each value in InputParams. The order is: major basin ID, output folder, projection file,
    ' then the land use, soils, Tc, sub basins and rainfall shapefiles, then five field names,
    ' five update flags and the dialog position. Values are positional, so the file must keep
    ' exactly this order. A missing or unparsable value throws; the handler logs it with the
    ' current step and clears g_blnNoErrors, and the remaining InputParams members keep whatever
    ' they held before.
    Dim CSys As cvlGIS.CSystem
    Dim intFileNum As Integer
    ' Step marker that the catch blocks add to their log message, so a failure can be placed
    ' within the sequence of reads.
    Dim intErrTracker As Int32
    Dim strApplicationPath As String
    Dim strText As String
    Dim strPath As String
    Dim strFileName As String
    Dim intLen As Integer

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      strText = ""
      strPath = ""
      strFileName = ""

      ' CSys supplies the text helpers used below. The code passes strText, strPath and
      ' strFileName to them and then reads the cleaned values back from the same variables.
      CSys = New cvlGIS.CSystem(g_CLogMessage.CallingFunction, _
                                g_CLogMessage.LogCategory, _
                                g_CLogMessage.LogPath)

      ' Get current directory.
      intErrTracker = 2
      ' FreeFile returns the next unused file number. The same number is closed on the normal path
      ' and in both catch blocks.
      intFileNum = FreeFile()
      strApplicationPath = My.Application.Info.DirectoryPath()
      ' Opens the file for sequential input. If the file is absent, FileOpen throws and the
      ' handler logs step 2 before anything has been stored.
      FileOpen(intFileNum, _
               strApplicationPath + "\" + m_strMapsPath, _
               OpenMode.Input, _
               OpenAccess.Default, _
               OpenShare.Default, -1)

      ' Get Major Basin ID.
      intErrTracker = 3
      ' Input reads one comma- or line-delimited field. A value containing a comma would therefore
      ' arrive in pieces; the land use and rainfall entries below use LineInput, which takes the
      ' whole line.
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.MajorBasinId = strText
      ' CallingFunction is set again before every log call because the log object is shared
      ' module-wide and every routine sets it, so each message is attributed to the routine
      ' writing it.
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Major Basin ID: " & strText)

      ' Get output folder path.
      intErrTracker = 4
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      CSys.StripSlash(strText)
      InputParams.OutputFolderPath = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Output folder path: " & strText)

      ' Get projection folder path & filename.
      intErrTracker = 5
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      ' ParseFullName fills strPath and strFileName from one entry. For the projection the file
      ' name is stored as it comes, with no characters removed, unlike the shapefile entries
      ' below.
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.ProjectionFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Projection folder path: " & strPath)
      intErrTracker = 6
      InputParams.ProjectionFileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Projection file name: " & strFileName)

      ' Get land use folder path & shapefile name.
      intErrTracker = 7
      ' The land use entry is read with LineInput, so the rest of the current line becomes the
      ' value, commas included.
      strText = LineInput(intFileNum)
      CSys.StripTab(strText)
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.LandUseFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Land use folder path: " & strPath)
      intErrTracker = 8
      ' Left keeps all but the last four characters, whatever they are: "landuse.shp" (11
      ' characters) becomes "landuse". A name shorter than four characters gives Left a negative
      ' length, which throws and ends the load at step 8.
      intLen = Len(strFileName)
      strFileName = Left(strFileName, intLen - 4) ' strip off the .shp extension
      InputParams.LandUseShapefileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Land use shapefile name: " & strFileName)

      ' Get soils folder path & shapefile name.
      intErrTracker = 9
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.SoilsFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Soils folder path: " & strPath)
      intErrTracker = 10
      ' Same four-character trim as for land use; the stored soils name has no extension, which is
      ' the form OpenFClassFromShapefile is called with later.
      intLen = Len(strFileName)
      strFileName = Left(strFileName, intLen - 4) ' strip off the .shp extension
      InputParams.SoilsShapefileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Soils shapefile name: " & strFileName)

      ' Get Tc folder path & shapefile name.
      intErrTracker = 11
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.TcFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Tc folder path: " & strPath)
      intErrTracker = 12
      ' Same trim for the Tc name. The Tc shapefile is the one file that UpdateTc edits in place
      ' rather than only reading.
      intLen = Len(strFileName)
      strFileName = Left(strFileName, intLen - 4) ' strip off the .shp extension
      InputParams.TcShapefileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Tc shapefile name: " & strFileName)

      ' Get sub basins folder path & shapefile name.
      intErrTracker = 13
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.SubBasinsFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Sub basins folder path: " & strPath)
      intErrTracker = 14
      ' The sub basins name is read by every Update routine, because each one either overlays on
      ' or writes to the sub basins shapefile.
      intLen = Len(strFileName)
      strFileName = Left(strFileName, intLen - 4) ' strip off the .shp extension
      InputParams.SubBasinsShapefileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Sub basins shapefile name: " & strFileName)

      ' Get rainfall folder path & shapefile name.
      intErrTracker = 7
      ' The rainfall entry is read with LineInput like the land use entry. It reuses step markers
      ' 7 and 8, so those numbers in a log can refer to either entry.
      strText = LineInput(intFileNum)
      CSys.StripTab(strText)
      CSys.ParseFullName(strText, strPath, strFileName)
      CSys.StripSlash(strPath)
      InputParams.RainFolderPath = strPath
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Rainfall folder path: " & strPath)
      intErrTracker = 8
      intLen = Len(strFileName)
      strFileName = Left(strFileName, intLen - 4) ' strip off the .shp extension
      InputParams.RainShapefileName = strFileName
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Rainfall shapefile name: " & strFileName)

      ' Get land use code field name.
      intErrTracker = 15
      ' Field names are stored as read. Their existence and type are checked later by the Validate
      ' routines, not here.
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.LandUseField = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Land use code field name: " & strText)

      ' Get soils code field name.
      intErrTracker = 16
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.SoilsField = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Soil code field name: " & strText)

      ' Get Tc identifier field name.
      intErrTracker = 17
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.TcField = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Tc ID field name: " & strText)

      ' Get sub basins identifier field name.
      intErrTracker = 18
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.SubBasinsField = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Sub basin ID field name: " & strText)

      ' Get rainfall code field name.
      intErrTracker = 15
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.RainField = strText
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Rainfall code field name: " & strText)

      ' Update land use checkbox
      intErrTracker = 19
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      ' CBool accepts "True" or "False" and numeric text, where any nonzero number is True. Any
      ' other text throws InvalidCastException, which the general handler logs at this step.
      InputParams.UpdateLandUse = CBool(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Update land use = " & CBool(strText))

      ' Update soils checkbox
      intErrTracker = 20
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.UpdateSoils = CBool(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Update soils = " & CBool(strText))

      ' Update Tc checkbox
      intErrTracker = 21
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.UpdateTc = CBool(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Update Tc = " & CBool(strText))

      ' Update subbasin checkbox
      intErrTracker = 22
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.UpdateSubBasins = CBool(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Update sub basins = " & CBool(strText))

      ' Update rainfall checkbox
      intErrTracker = 23
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.UpdateRain = CBool(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Update rainfall = " & CBool(strText))

      ' Get Dialog X
      intErrTracker = 24
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      ' CInt converts numeric text and rounds any fraction. Empty or non-numeric text throws and
      ' ends the load after all other values have been stored.
      InputParams.DialogLeftX = CInt(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Dialog left X = " & strText)

      ' Get Dialog Y
      intErrTracker = 25
      Input(intFileNum, strText)
      CSys.StripTab(strText)
      InputParams.DialogTopY = CInt(strText)
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Dialog left Y = " & strText)

      ' Close.
      intErrTracker = 26
      ' Reached only when every value was read. After an exception the catch blocks close it.
      FileClose(intFileNum)

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      ' Closing the file here as well keeps the file number from staying open after a failed read.
      ' The sub then returns normally, so g_blnNoErrors is the only failure signal.
      FileClose(intFileNum)

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.LoadData"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      FileClose(intFileNum)

    End Try

  End Sub
#End Region

#Region "Validate the spatial references of the input shapefiles."
  ' ----------------------------------------------------------------------
  ' Validate the spatial references of the input shapefiles.
  ' If they are the same, return True.
  ' If they differ, notify the user and return False.
  ' ----------------------------------------------------------------------
  Friend Function ValidateSpRefs(ByRef InputParams As CInputParams) As Boolean

    ' Opens every shapefile that the selected updates need, reads each spatial reference name, and
    ' compares the names pairwise. Land use, soils and rainfall each also need the sub basins
    ' shapefile; Tc on its own does not. A shapefile that cannot be opened shows a message and
    ' returns False at once. Fewer than two opened shapefiles leaves nothing to compare and
    ' returns True. An exception is logged, clears g_blnNoErrors and returns the function's
    ' default, False.
    Dim intErrTracker As Int32
    Dim CGDB As cvlGIS.CGDB
    Dim pLandUseFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pSoilFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pTcFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pRainFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
    Dim strLandUseSpRef As String
    Dim blnUpdateLandUse As Boolean
    Dim blnUpdateSoils As Boolean
    Dim blnUpdateTc As Boolean
    Dim blnUpdateSubBs As Boolean
    Dim blnUpdateRain As Boolean
    ' Set by any mismatching pair. It is read once after all the comparisons, so the user sees a
    ' single message however many pairs differ.
    Dim blnConflict As Boolean
    Dim strSoilSpRef As String
    Dim strSubBasinsSpRef As String
    Dim strTcSpRef As String
    Dim strRainSpRef As String
    ' Counts shapefiles opened, only to decide whether a comparison is needed. The sub basins file
    ' can be counted more than once, for example when soils and rainfall are both selected, but
    ' the count is only tested against 2.
    Dim intNumFCs As Integer

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, _
                             g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
      blnUpdateLandUse = False
      blnUpdateSoils = False
      blnUpdateSubBs = False
      blnUpdateTc = False
      blnUpdateRain = False
      blnConflict = False
      strLandUseSpRef = ""
      strSoilSpRef = ""
      strSubBasinsSpRef = ""
      strTcSpRef = ""
      strRainSpRef = ""
      intNumFCs = 0
      intErrTracker = 2
      ' Translates the five update flags into what must be opened. Example: with only UpdateRain
      ' set, blnUpdateRain and blnUpdateSubBs become True, so the rainfall and sub basins files
      ' are opened and compared. With only UpdateTc set, one file is opened and True is returned
      ' without any comparison.
      If InputParams.UpdateLandUse = True Then
        blnUpdateLandUse = True
        blnUpdateSubBs = True
      End If
      If InputParams.UpdateSoils = True Then
        blnUpdateSoils = True
        blnUpdateSubBs = True
      End If
      If InputParams.UpdateSubBasins = True Then
        blnUpdateSubBs = True
      End If
      If InputParams.UpdateTc = True Then
        blnUpdateTc = True
      End If
      If InputParams.UpdateRain = True Then
        blnUpdateRain = True
        blnUpdateSubBs = True
      End If

      ' Get the land use shapefile spatial reference.
      intErrTracker = 3
      If blnUpdateLandUse = True Then
        pLandUseFClass = CGDB.OpenFClassFromShapefile(InputParams.LandUseFolderPath, _
                                                      InputParams.LandUseShapefileName)
        If pLandUseFClass Is Nothing Then
          MsgBox("The input land use shapefile '" & _
                 InputParams.LandUseShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.LandUseFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Land Use Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        ' The feature class is cast to IGeoDataset to reach its SpatialReference. Only the Name
        ' string is compared, so two references with equal names count as the same.
        pGeoDataset = pLandUseFClass
        strLandUseSpRef = pGeoDataset.SpatialReference.Name
        intNumFCs = intNumFCs + 1
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Land use spatial reference: " & _
                                    strLandUseSpRef)

        ' Get sub basins shapefile spatial reference.
        intErrTracker = 4
        ' Land use always needs the sub basins shapefile, so it is opened and counted inside the
        ' land use branch.
        pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                        InputParams.SubBasinsShapefileName)
        If pSubBasinsFClass Is Nothing Then
          MsgBox("The input sub basins shapefile '" & _
                 InputParams.SubBasinsShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.SubBasinsFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        pGeoDataset = pSubBasinsFClass
        strSubBasinsSpRef = pGeoDataset.SpatialReference.Name
        intNumFCs = intNumFCs + 1
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & _
                                    strSubBasinsSpRef)
      End If

      ' Get the soil shapefile spatial reference.
      intErrTracker = 5
      If blnUpdateSoils = True Then
        pSoilFClass = CGDB.OpenFClassFromShapefile(InputParams.SoilsFolderPath, _
                                                   InputParams.SoilsShapefileName)
        If pSoilFClass Is Nothing Then
          MsgBox("The input soils shapefile '" & _
                 InputParams.SoilsShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.SoilsFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Soils Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        intErrTracker = 6
        pGeoDataset = pSoilFClass
        strSoilSpRef = pGeoDataset.SpatialReference.Name
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Soils spatial reference: " & _
                                    strSoilSpRef)
        intNumFCs = intNumFCs + 1

        ' Get the sub basins shapefile spatial reference,
        ' if it hasn't been gotten already.
        intErrTracker = 7
        ' strSubBasinsSpRef is still empty only when the land use branch did not run, so this
        ' skips opening the sub basins shapefile a second time.
        If strSubBasinsSpRef = "" Then
          pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                          InputParams.SubBasinsShapefileName)
          If pSubBasinsFClass Is Nothing Then
            MsgBox("The input sub basins shapefile '" & _
                   InputParams.SubBasinsShapefileName & _
                   "'" & vbCrLf & "cannot be found at path " & _
                   InputParams.SubBasinsFolderPath & vbCrLf & _
                   "Please remedy this error and begin again.", _
                   MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
            ValidateSpRefs = False
            Exit Function
          End If
          pGeoDataset = pSubBasinsFClass
          strSubBasinsSpRef = pGeoDataset.SpatialReference.Name
          intNumFCs = intNumFCs + 1
          g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
          g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & _
                                      strSubBasinsSpRef)
        End If
      End If

      ' Get the sub basins shapefile spatial reference, if needed
      ' and if we haven't gotten it already.
      intErrTracker = 8
      If blnUpdateSubBs = True Then
        ' Covers runs where sub basins are needed but neither land use nor soils opened them, for
        ' example UpdateSubBasins alone, or rainfall without land use or soils.
        If strSubBasinsSpRef = "" Then
          pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                          InputParams.SubBasinsShapefileName)
          If pSubBasinsFClass Is Nothing Then
            MsgBox("The input sub basins shapefile '" & _
                   InputParams.SubBasinsShapefileName & _
                   "'" & vbCrLf & "cannot be found at path " & _
                   InputParams.SubBasinsFolderPath & vbCrLf & _
                   "Please remedy this error and begin again.", _
                   MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
            ValidateSpRefs = False
            Exit Function
          End If
          intErrTracker = 9
          pGeoDataset = pSubBasinsFClass
          strSubBasinsSpRef = pGeoDataset.SpatialReference.Name
          intNumFCs = intNumFCs + 1
          g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
          g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & _
                                      strSubBasinsSpRef)
        End If
      End If

      ' Get the Tc shapefile spatial reference.
      intErrTracker = 10
      If blnUpdateTc = True Then
        pTcFClass = CGDB.OpenFClassFromShapefile(InputParams.TcFolderPath, _
                                                 InputParams.TcShapefileName)
        If pTcFClass Is Nothing Then
          MsgBox("The input Tc shapefile '" & _
                 InputParams.TcShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.TcFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Tc Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        intErrTracker = 11
        pGeoDataset = pTcFClass
        strTcSpRef = pGeoDataset.SpatialReference.Name
        intNumFCs = intNumFCs + 1
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Tc spatial reference: " & _
                                    strTcSpRef)
      End If

      ' Get the rainfall shapefile spatial reference.
      intErrTracker = 12
      If blnUpdateRain = True Then
        pRainFClass = CGDB.OpenFClassFromShapefile(InputParams.RainFolderPath, _
                                                   InputParams.RainShapefileName)
        If pRainFClass Is Nothing Then
          MsgBox("The input rainfall shapefile '" & _
                 InputParams.RainShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.RainFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Rainfall Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        pGeoDataset = pRainFClass
        strRainSpRef = pGeoDataset.SpatialReference.Name
        intNumFCs = intNumFCs + 1
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Rainfall spatial reference: " & _
                                    strRainSpRef)

        ' Get sub basins shapefile spatial reference.
        intErrTracker = 13
        ' The rainfall branch always reopens the sub basins shapefile and overwrites
        ' strSubBasinsSpRef, which for the same file gives the same name.
        pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                        InputParams.SubBasinsShapefileName)
        If pSubBasinsFClass Is Nothing Then
          MsgBox("The input sub basins shapefile '" & _
                 InputParams.SubBasinsShapefileName & _
                 "'" & vbCrLf & "cannot be found at path " & _
                 InputParams.SubBasinsFolderPath & vbCrLf & _
                 "Please remedy this error and begin again.", _
                 MsgBoxStyle.Exclamation, "Input Sub Basins Shapefile")
          ValidateSpRefs = False
          Exit Function
        End If
        pGeoDataset = pSubBasinsFClass
        strSubBasinsSpRef = pGeoDataset.SpatialReference.Name
        ' The count rises only when land use is off, because the land use branch has already
        ' counted the sub basins shapefile.
        If blnUpdateLandUse = False Then intNumFCs = intNumFCs + 1
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
        g_CLogMessage.LogMessageNew("Subbasins spatial reference: " & _
                                    strSubBasinsSpRef)
      End If

      ' Compare the spatial references, if there are at least
      ' two shapefiles to be compared.
      intErrTracker = 14
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
      g_CLogMessage.LogMessageNew("Number of input shapefiles to be used: " & intNumFCs)
      ' With fewer than two shapefiles there is no pair to compare, so the result is True. The
      ' Leaving message below is not logged on this path.
      If intNumFCs < 2 Then
        ValidateSpRefs = True
        Exit Function
      End If
      intErrTracker = 15
      ' Only selected layers take part, so an unselected layer's empty name never causes a
      ' conflict. Example: with land use and Tc selected, and names "A" for land use, "A" for sub
      ' basins and "B" for Tc, the land use versus Tc test differs, blnConflict becomes True and
      ' False is returned.
      If blnUpdateLandUse = True Then
        If strLandUseSpRef <> strSubBasinsSpRef Then
          blnConflict = True
        End If
        If blnUpdateSoils = True Then
          If strLandUseSpRef <> strSoilSpRef Then
            blnConflict = True
          End If
        End If
        If blnUpdateTc = True Then
          If strLandUseSpRef <> strTcSpRef Then
            blnConflict = True
          End If
        End If
      End If
      intErrTracker = 16
      If blnUpdateSoils = True Then
        If strSoilSpRef <> strSubBasinsSpRef Then
          blnConflict = True
        End If
        If blnUpdateTc = True Then
          If strSoilSpRef <> strTcSpRef Then
            blnConflict = True
          End If
        End If
      End If
      intErrTracker = 17
      ' blnUpdateSubBs is True whenever land use, soils, rainfall or sub basins were chosen, so in
      ' those runs this also ties Tc to the sub basins reference.
      If blnUpdateSubBs = True Then
        If blnUpdateTc = True Then
          If strSubBasinsSpRef <> strTcSpRef Then
            blnConflict = True
          End If
        End If
      End If
      intErrTracker = 18
      ' Rainfall is compared with sub basins always, and with soils and Tc when those are
      ' selected. It is not compared directly with land use; that pair is only linked through the
      ' land use versus sub basins test.
      If blnUpdateRain = True Then
        If strRainSpRef <> strSubBasinsSpRef Then
          blnConflict = True
        End If
        If blnUpdateSoils = True Then
          If strRainSpRef <> strSoilSpRef Then
            blnConflict = True
          End If
        End If
        If blnUpdateTc = True Then
          If strRainSpRef <> strTcSpRef Then
            blnConflict = True
          End If
        End If
      End If

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
      g_CLogMessage.LogMessageNew("Leaving")

      ' Return False if the spatial references are not
      ' all the same.
      intErrTracker = 19
      ' One message covers any number of mismatches. The individual names appear only in the log
      ' lines written above.
      If blnConflict = True Then
        MsgBox("The input shapefiles to be applied have inconsistent spatial" & vbCrLf & _
               "references.  Please remedy this error and begin again.", _
               MsgBoxStyle.Exclamation, "Input Spatial References")
        ValidateSpRefs = False
        Exit Function
      End If

      ValidateSpRefs = True

    Catch excep As System.Runtime.InteropServices.COMException

      ' No rethrow: the function ends with its default value, False, so the caller sees a failed
      ' validation plus a cleared g_blnNoErrors.
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
                                  & ", " & excep.Message & ": intErrTracker = " & _
                                  intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSpRefs"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message & _
                                  ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Function
#End Region

#Region "UpdateLandUse()"
  ' ----------------------------------------------------------------------
  ' UpdateLandUse()
  ' ----------------------------------------------------------------------
  Friend Sub UpdateLandUse(ByVal InputParams As CInputParams, _
                           ByRef pBar As ProgressBar)

    ' Builds TempLuData in the output folder. For each sub basin whose BasinId equals the major
    ' basin ID, every land use polygon that the spatial filter reports as intersecting it is
    ' clipped to it, and one row is written: basin ID, sub basin ID, land use code, clipped area
    ' and, if present, the supplement value. After the rows are flushed, SumRemoveDuplicates
    ' merges rows that share a sub basin and a code by summing their areas. A validation failure
    ' or any exception clears g_blnNoErrors and returns without rethrowing.
    Dim strMajorBasinId As String
    Dim CGDB As cvlGIS.CGDB
    Dim CGeometry As cvlGIS.CGeometry
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pLandUseFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim sbsQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
    Dim landuseQueryFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
    Dim sbsFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim sbsFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim lucodeFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim lucodeFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim intersectGeometry As ESRI.ArcGIS.Geometry.IGeometry
    Dim lucodeGeometry As ESRI.ArcGIS.Geometry.IGeometry
    ' Sub basin IDs in the order they are visited. SumRemoveDuplicates walks exactly this list, so
    ' rows are merged only for sub basins collected here.
    Dim scSbsIds As System.Collections.Specialized.StringCollection
    Dim lucodeValueNum As Double
    Dim lucodeValueStr As String
    Dim sbsGeoPolygon As ESRI.ArcGIS.Geometry.IGeometry
    Dim blnSupplement As Boolean
    Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
    Dim basinIdIdx As Integer
    Dim lucodeIdx As Integer
    Dim sbsIdIdx As Integer
    Dim intErrTracker As Int32
    Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
    Dim strSubBasinId As String
    Dim intSupplementIndex As Integer
    Dim pSupplementField As ESRI.ArcGIS.Geodatabase.IField
    Dim pRowBuffer As ESRI.ArcGIS.Geodatabase.IRowBuffer
    Dim intLUcodeFldIdx As Integer
    Dim intSBsIdFldIdx As Integer
    Dim pTableFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim intAreaIdx As Integer
    ' Toggled once per sub basin. The bar steps only when the flag flips back to True, that is
    ' after every second sub basin.
    Dim blnFirstTime As Boolean
    Dim lngTempArea As Long
    Dim pIntersectArea As ESRI.ArcGIS.Geometry.IArea
    Dim intSupplementIdx As Integer

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
      CGeometry = New cvlGIS.CGeometry(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      ' Open the land use and sub basins shapefiles.
      pLandUseFClass = CGDB.OpenFClassFromShapefile(InputParams.LandUseFolderPath, _
                                                    InputParams.LandUseShapefileName)
      ' Both classes are opened before validation. If either comes back as Nothing,
      ' ValidateLandUse's first property access throws inside its own Try, so it returns False and
      ' this sub stops.
      pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                      InputParams.SubBasinsShapefileName)

      ' Validate the information in the input shapefiles.
      If ValidateLandUse(InputParams, pLandUseFClass, pSubBasinsFClass) = False Then
        ' Validation also sets m_blnLandUseFieldIsNumeric, which SetupLandUseFields and the loop
        ' below rely on, so it must come before both.
        g_blnNoErrors = False
        Exit Sub
      End If

      ' Collect the Id's of the subbasins.
      scSbsIds = New System.Collections.Specialized.StringCollection

      ' Initialize the land use code value.
      lucodeValueStr = ""

      ' Set up the progress bar.
      intErrTracker = 2
      With pBar
        .Minimum = 0
        ' The maximum is the count of all sub basins, not only those in the major basin, and Value
        ' starts at 1. This loop and SumRemoveDuplicates each step the same bar once per two sub
        ' basins.
        .Maximum = pSubBasinsFClass.FeatureCount(Nothing)
        .Value = 1
        .Step = 1
      End With

      ' Create landuse spatial filter
      landuseQueryFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
      ' Intersects selects every land use polygon that overlaps or touches the sub basin. The
      ' shared area is computed for each pair below, so the filter only narrows the candidates.
      With landuseQueryFilter
        .GeometryField = "SHAPE"
        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
      End With

      ' Get the field index values.
      intErrTracker = 3
      ' FindField returns -1 for a missing name. The code field has already been checked by
      ' ValidateLandUse, while Supplement is optional and -1 simply means no supplement column.
      intLUcodeFldIdx = pLandUseFClass.FindField(InputParams.LandUseField)
      intSupplementIdx = pLandUseFClass.FindField(m_strSupplement)
      If intSupplementIdx = -1 Then
        blnSupplement = False
        pSupplementField = Nothing
      Else
        blnSupplement = True
        pSupplementField = pLandUseFClass.Fields.Field(intSupplementIdx)
      End If
      intSBsIdFldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)

      ' Set up the table and the cursor.
      intErrTracker = 4
      ' The table schema depends on blnSupplement and on the numeric flag: four columns without a
      ' supplement, five with it.
      pTableFields = SetupLandUseFields(blnSupplement, pSupplementField)
      pTable = CGDB.CreateDBFTable(Nothing, InputParams.OutputFolderPath, _
                                      m_strTempLuData, pTableFields)
      ' Insert(True) gives a buffered insert cursor, and the rows reach the DBF when Flush runs
      ' after the loop. One row buffer is reused for every row; each InsertRow writes its current
      ' values.
      pCursor = pTable.Insert(True)
      pRowBuffer = pTable.CreateRowBuffer

      ' Get the field names.
      intErrTracker = 5
      ' Column indexes are looked up by name after the table is created rather than taken from the
      ' slot order in SetupLandUseFields. intSupplementIndex is -1 without a supplement, but then
      ' it is never used.
      With pTable
        basinIdIdx = .FindField(m_strBasinId)
        sbsIdIdx = .FindField(m_strSubBasinId)
        lucodeIdx = .FindField(m_strLuCode)
        intAreaIdx = .FindField(m_strAreaSF)
        intSupplementIndex = .FindField(m_strSupplement)
      End With

      ' Save the major basin ID.
      intErrTracker = 6
      strMajorBasinId = InputParams.MajorBasinId

      sbsQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
      ' The major basin ID is quoted with any apostrophe doubled, so AB'1 becomes 'AB''1' and only
      ' sub basins whose BasinId matches exactly are read.
      sbsQueryFilter.WhereClause = m_strBasinId _
                                   & " = '" & Replace(strMajorBasinId, "'", "''") & "'"
      sbsFeatureCursor = pSubBasinsFClass.Search(sbsQueryFilter, False)

      ' Isolate the desired sub basins polygon.
      intErrTracker = 7
      sbsFeature = sbsFeatureCursor.NextFeature

      ' Process all polygons in the selected major basin.
      blnFirstTime = True
      While Not sbsFeature Is Nothing

        ' Store the current sub basin ID (needed later).
        intErrTracker = 8
        ' The ID is read through the sub basins field named in the settings, which was validated
        ' as text. The same string goes into each row and into scSbsIds.
        strSubBasinId = sbsFeature.Value(intSBsIdFldIdx)
        scSbsIds.Add(strSubBasinId)

        ' Get the sub basin geometry.
        sbsGeoPolygon = sbsFeature.ShapeCopy
        ' ShapeCopy returns a copy, so simplifying it leaves the stored sub basin untouched. The
        ' simplified copy serves both as the filter geometry and as the first operand of the
        ' intersection.
        CGeometry.SimplifyCvl(sbsGeoPolygon, False, False, False, True)

        ' Search for all of the land use polygons in
        ' the current sub basin.
        intErrTracker = 9
        landuseQueryFilter.Geometry = sbsGeoPolygon
        lucodeFeatureCursor = pLandUseFClass.Search(landuseQueryFilter, False)
        lucodeFeature = lucodeFeatureCursor.NextFeature

        ' Intersect the polygons from the two shapefiles.
        While Not lucodeFeature Is Nothing

          ' Save the land use code value.
          intErrTracker = 10
          ' Only the variable matching the field type is assigned. The other keeps its last value
          ' and is not written to the row.
          If m_blnLandUseFieldIsNumeric = True Then
            lucodeValueNum = lucodeFeature.Value(intLUcodeFldIdx)          ' land use code value
          Else
            lucodeValueStr = lucodeFeature.Value(intLUcodeFldIdx)          ' land use code value
          End If

          ' Get the land use geodatabase feature.
          intErrTracker = 11
          ' The land use polygon is also copied and simplified before the intersection, so both
          ' operands have gone through the same SimplifyCvl call.
          lucodeGeometry = lucodeFeature.ShapeCopy
          CGeometry.SimplifyCvl(lucodeGeometry, False, False, False, True)

          ' Intersect the geodatabase polygons.
          intErrTracker = 110
          ' The 2D dimension is requested so the result can be cast to IArea below. A result that
          ' does not expose IArea would throw at the cast and be logged at step 112.
          intersectGeometry = CGeometry.IntersectCvl(sbsGeoPolygon, lucodeGeometry, _
                            ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension, False)

          ' Get the area of the intersected land use/sub basin polygon.
          intErrTracker = 112
          pIntersectArea = intersectGeometry
          intErrTracker = 113
          ' lngTempArea is a Long, so the intersected area is rounded to a whole number in the
          ' units of the spatial reference. For example, 1520.6 is stored as 1521.
          lngTempArea = pIntersectArea.Area                     ' area of intersected land use/sub basin polygon

          ' Set the feature buffer's values.
          intErrTracker = 12
          ' BasinId comes from the major basin ID, not from the feature. Because the buffer keeps
          ' values between rows, every column used is rewritten for each row.
          With pRowBuffer
            .Value(basinIdIdx) = strMajorBasinId               ' Major Basin Id
            .Value(sbsIdIdx) = strSubBasinId                   ' Sub Basin Id number
            If m_blnLandUseFieldIsNumeric = True Then
              .Value(lucodeIdx) = lucodeValueNum                 ' land use code value
            Else
              .Value(lucodeIdx) = lucodeValueStr                 ' land use code value
            End If
            .Value(intAreaIdx) = lngTempArea                  ' intersected land use/sub basin polygon area
            If blnSupplement = True Then
              intErrTracker = 13
              ' The value is converted to the type the supplement column was created with, which
              ' SetupLandUseFields copied from this same source field. A type other than the five
              ' listed gets no assignment in this row.
              If pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Then
                .Value(intSupplementIndex) = _
                    CDbl(lucodeFeature.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Then
                .Value(intSupplementIndex) = _
                    CSng(lucodeFeature.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Then
                .Value(intSupplementIndex) = _
                    CInt(lucodeFeature.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Then
                .Value(intSupplementIndex) = _
                    CShort(lucodeFeature.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                .Value(intSupplementIndex) = _
                    CStr(lucodeFeature.Value(intSupplementIdx))
              End If
            End If
          End With

          ' Insert the feature buffer into the geodatabase table.
          intErrTracker = 14
          ' One row is written per candidate pair, whatever area the intersection yields, so a
          ' land use polygon spread across several sub basins produces one row per sub basin.
          pCursor.InsertRow(pRowBuffer)

          lucodeFeature = lucodeFeatureCursor.NextFeature
        End While

        intErrTracker = 15
        ' The next sub basin is fetched before the progress step. The outer loop ends when the
        ' cursor returns Nothing.
        sbsFeature = sbsFeatureCursor.NextFeature
        blnFirstTime = Not blnFirstTime
        If blnFirstTime = True Then
          pBar.PerformStep()
          Application.DoEvents()
        End If
      End While

      ' Flush changes to table buffer to the table on disk.
      intErrTracker = 16
      ' The flush must come before SumRemoveDuplicates, which searches, updates and deletes rows
      ' in this same table.
      pCursor.Flush()

      ' Remove duplicate vector entries and sum areas.
      intErrTracker = 17
      ' Example: if sub basin S1 produced rows (S1, 11, 400), (S1, 11, 120) and (S1, 12, 75), and
      ' RemoveStringDuplicates reports 11 as a duplicate, S1 ends with (S1, 11, 520) and (S1, 12,
      ' 75).
      SumRemoveDuplicates(pTable, scSbsIds, m_strLuCode, pBar, DuplicateType.LandUse)

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      ' Any COM failure is logged with its error code and the last step reached. The sub then
      ' returns normally with g_blnNoErrors False.
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateLandUse"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "Validate the land use and sub basins shapefiles."
  ' ----------------------------------------------------------------------
  ' Validate the land use and sub basins shapefiles.
  ' ----------------------------------------------------------------------
  Friend Function ValidateLandUse(ByRef InputParams As CInputParams, ByRef pLandUseFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                  ByRef pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean

    ' Checks, in order, that land use is a polygon class whose configured code field is Double,
    ' Single or String. It then checks that sub basins is a polygon class with a text BasinId
    ' field and a text sub basin ID field. The first failing check shows a message naming the file
    ' and folder and returns False. As a side effect it records in m_blnLandUseFieldIsNumeric
    ' whether the code is numeric. An exception also returns False, because blnContinue is still
    ' False.
    Dim intErrTracker As Int32
    Dim intFldIdx As Integer
    Dim pFld As ESRI.ArcGIS.Geodatabase.IField
    Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
    Dim blnContinue As Boolean

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
      g_CLogMessage.LogMessageNew("Entering")
      blnContinue = False

      ' Make sure that the shapefiles contain polygons.
      intErrTracker = 1
      ' The IDataset view supplies the workspace path for the messages. pDS is reassigned to the
      ' sub basins class before its own checks.
      pDS = pLandUseFClass
      If pLandUseFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the land use shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Land Use Shapefile")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 2
      intFldIdx = pLandUseFClass.FindField(InputParams.LandUseField)
      If intFldIdx = -1 Then
        MsgBox("The land use shapefile is missing the '" & _
               InputParams.LandUseField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.LandUseField, _
               MsgBoxStyle.Exclamation, "Land Use Field")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 3
      pFld = pLandUseFClass.Fields.Field(intFldIdx)
      ' Integer code fields are refused here. Only Double and Single count as numeric, and such
      ' codes become Double in the output table.
      Select Case pFld.Type
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
          m_blnLandUseFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
          m_blnLandUseFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
          m_blnLandUseFieldIsNumeric = False
        Case Else
          MsgBox("The type of the '" & InputParams.LandUseField & "' field in the land use shapefile" & vbCrLf & _
                 "should be character or decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                 "Filename: " & pLandUseFClass.AliasName & vbCrLf & _
                 "Path: " & pDS.Workspace.PathName & vbCrLf & _
                 "Field name: " & InputParams.LandUseField, _
                 MsgBoxStyle.Exclamation, "Land Use Field")
          ValidateLandUse = False
          Exit Function
      End Select

      intErrTracker = 4
      pDS = pSubBasinsFClass
      If pSubBasinsFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 5
      ' BasinId must be text because UpdateLandUse filters it with a quoted where clause and
      ' stores it in a String column.
      intFldIdx = pSubBasinsFClass.FindField(m_strBasinId)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 6
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 7
      ' The sub basin ID must be text because SumRemoveDuplicates always quotes it in its where
      ' clauses.
      intFldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the '" & _
               InputParams.SubBasinsField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateLandUse = False
        Exit Function
      End If
      intErrTracker = 8
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the '" & InputParams.SubBasinsField & "' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateLandUse = False
        Exit Function
      End If

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
      g_CLogMessage.LogMessageNew("Leaving")
      blnContinue = True

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateLandUse"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

    ' Reached after normal completion and after either handler. The early Exit Function paths skip
    ' it but have already set the result to False.
    Return blnContinue

  End Function
#End Region

#Region "Update rainfall table."
  ' ----------------------------------------------------------------------
  ' Update rainfall table.
  ' ----------------------------------------------------------------------
  Friend Sub UpdateRainfall(ByVal InputParams As CInputParams, ByRef pBar As ProgressBar)

    ' Performs the same overlay as UpdateLandUse, using the rainfall shapefile and TempRainData,
    ' with two differences. Every sub basin is processed, not only those in the major basin, and
    ' each row's BasinId is read from the sub basin feature itself. This loop does not check
    ' g_blnCancelled.
    Dim blnSupplement As Boolean
    Dim CGDB As cvlGIS.CGDB
    Dim pCGeometry As cvlGIS.CGeometry
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pRainFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
    Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pRowBuffer As ESRI.ArcGIS.Geodatabase.IRowBuffer
    Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pFeature1 As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pFeature2 As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pIntersectGeometry As ESRI.ArcGIS.Geometry.IGeometry
    Dim pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry
    Dim pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry
    ' Sub basin IDs in visit order. They are handed to SumRemoveDuplicates, which merges rows per
    ' ID.
    Dim pSubBasinIds As System.Collections.Specialized.StringCollection
    Dim dblNumberValue As Double
    Dim strStringValue As String
    Dim strSubBasinId As String
    Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
    Dim pTableFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim pSvInsertRowCursor As ESRI.ArcGIS.Geodatabase.ICursor
    Dim lngTempArea As Long
    Dim intRainfallFieldIdx As Integer
    Dim intSBsIdFieldIdx As Integer
    Dim intBasinIdIdx As Integer
    Dim intTableBasinIdIdx As Integer
    Dim intSubBasinIdIdx As Integer
    Dim intRainfallIdx As Integer
    Dim intAreaIdx As Integer
    Dim intSupplementIndex As Integer
    Dim pSupplementField As ESRI.ArcGIS.Geodatabase.IField
    Dim blnFirstTime As Boolean
    Dim strBasinId As String
    Dim intErrTracker As Int32
    Dim pIntersectArea As ESRI.ArcGIS.Geometry.IArea
    Dim intSupplementIdx As Integer

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
      pCGeometry = New cvlGIS.CGeometry(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      ' Open the rainfall and sub basins shapefiles.
      pRainFClass = CGDB.OpenFClassFromShapefile(InputParams.RainFolderPath, _
                                                 InputParams.RainShapefileName)
      pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                      InputParams.SubBasinsShapefileName)

      ' Validate the information in the input shapefiles.
      If ValidateRainfall(InputParams, pRainFClass, pSubBasinsFClass) = False Then
        ' ValidateRainfall sets m_blnRainfallFieldIsNumeric, which SetupRainfallFields and the
        ' loop below read, so it must run first.
        g_blnNoErrors = False
        Exit Sub
      End If

      ' Collect the Id's of the subbasins.
      pSubBasinIds = New System.Collections.Specialized.StringCollection

      ' Initialize the rainfall code value.
      strStringValue = ""

      ' Set up the progress bar.
      intErrTracker = 2
      With pBar
        .Minimum = 0
        ' The maximum equals the count of all sub basins, matching the unfiltered search below.
        ' Steps still happen only every second sub basin.
        .Maximum = pSubBasinsFClass.FeatureCount(Nothing)
        .Value = 1
        .Step = 1
      End With

      ' Create rainfall spatial filter
      pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
      With pSpatialFilter
        .GeometryField = "SHAPE"
        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
      End With

      ' Get the field index values.
      intErrTracker = 3
      intRainfallFieldIdx = pRainFClass.FindField(InputParams.RainField)
      intSupplementIdx = pRainFClass.FindField(m_strSupplement)
      If intSupplementIdx = -1 Then
        blnSupplement = False
        pSupplementField = Nothing
      Else
        blnSupplement = True
        pSupplementField = pRainFClass.Fields.Field(intSupplementIdx)
      End If
      ' The BasinId index in the sub basins class is needed here, unlike in land use, because the
      ' basin ID comes from each feature.
      intBasinIdIdx = pSubBasinsFClass.FindField(m_strBasinId)
      intSBsIdFieldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)

      ' Set up the table and the cursor.
      intErrTracker = 4
      pTableFields = SetupRainfallFields(blnSupplement, pSupplementField)
      pTable = CGDB.CreateDBFTable(Nothing, InputParams.OutputFolderPath, _
                                   m_strTempRainData, pTableFields)
      ' Buffered insert cursor and a single reused row buffer, as in UpdateLandUse. Nothing
      ' reaches the table until Flush.
      pSvInsertRowCursor = pTable.Insert(True)
      pRowBuffer = pTable.CreateRowBuffer

      ' Get the field names
      intErrTracker = 5
      With pTable
        intTableBasinIdIdx = .FindField(m_strBasinId)
        intSubBasinIdIdx = .FindField(m_strSubBasinId)
        intRainfallIdx = .FindField(m_strRainCode)
        intAreaIdx = .FindField(m_strAreaSF)
        intSupplementIndex = .FindField(m_strSupplement)
      End With

      ' Get all of the sub basins.
      intErrTracker = 6
      ' Search(Nothing) returns every sub basin, so the table can hold rows for several basins.
      pFeatureCursor = pSubBasinsFClass.Search(Nothing, False)

      ' Isolate the desired subbasin polygon.
      intErrTracker = 7
      pFeature1 = pFeatureCursor.NextFeature

      ' Process all sub basin polygons.
      blnFirstTime = True
      While Not pFeature1 Is Nothing

        ' Store the current sub basin ID (needed later).
        intErrTracker = 8
        ' Both IDs were validated as text fields. A null value would fail the conversion to String
        ' and be logged at step 8.
        strBasinId = pFeature1.Value(intBasinIdIdx)
        strSubBasinId = pFeature1.Value(intSBsIdFieldIdx)
        pSubBasinIds.Add(strSubBasinId)

        ' Get the geometry from the feature buffer.
        pGeometry1 = pFeature1.ShapeCopy
        pCGeometry.SimplifyCvl(pGeometry1, False, False, False, True)

        ' Search for all of the rainfall polygons in
        ' the current sub basin.
        intErrTracker = 9
        ' The simplified sub basin copy selects candidate rainfall polygons. The same copy is then
        ' the first operand of each intersection.
        pSpatialFilter.Geometry = pGeometry1
        pFCursor = pRainFClass.Search(pSpatialFilter, False)
        pFeature2 = pFCursor.NextFeature

        ' Intersect the polygons from the two shapefiles.
        While Not pFeature2 Is Nothing

          ' Save the rainfall code value.
          intErrTracker = 10
          If m_blnRainfallFieldIsNumeric = True Then
            dblNumberValue = pFeature2.Value(intRainfallFieldIdx) ' rainfall value
          Else
            strStringValue = pFeature2.Value(intRainfallFieldIdx) ' rainfall value
          End If

          ' Get the rainfall geodatabase feature copy.
          intErrTracker = 11
          pGeometry2 = pFeature2.ShapeCopy
          pCGeometry.SimplifyCvl(pGeometry2, False, False, False, True)

          ' Intersect the geodatabase polygons.
          intErrTracker = 110
          ' Each candidate is clipped to the sub basin, so only the shared part's area is
          ' recorded.
          pIntersectGeometry = pCGeometry.IntersectCvl(pGeometry1, pGeometry2, _
                                                      ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension, False)

          ' Get the area of the intersected rainfall/sub basin polygon.
          intErrTracker = 112
          pIntersectArea = pIntersectGeometry
          intErrTracker = 113
          ' The area is stored as a Long, so it is rounded to a whole unit, with halves going to
          ' the even value: 42.5 becomes 42 and 43.5 becomes 44.
          lngTempArea = pIntersectArea.Area ' area of intersected rainfall/sub basin polygon

          ' Set the feature buffer's values.
          intErrTracker = 12
          With pRowBuffer
            .Value(intTableBasinIdIdx) = strBasinId ' Major Basin Id number
            ' The step values 210 to 510 mark each column assignment, so a conversion failure can
            ' be traced to a single column.
            intErrTracker = 210
            .Value(intSubBasinIdIdx) = strSubBasinId     ' Sub Basin Id number
            If m_blnRainfallFieldIsNumeric = True Then
              intErrTracker = 310
              .Value(intRainfallIdx) = dblNumberValue ' rainfall code value
            Else
              intErrTracker = 410
              .Value(intRainfallIdx) = strStringValue ' rainfall code value
            End If
            intErrTracker = 510
            .Value(intAreaIdx) = lngTempArea                  ' intersected rainfall/sub basin polygon area
            If blnSupplement = True Then
              intErrTracker = 13
              ' The supplement value is converted to the type copied into the table by
              ' SetupRainfallFields. Types outside the five listed get no assignment.
              If pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Then
                .Value(intSupplementIndex) = _
                    CDbl(pFeature2.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Then
                .Value(intSupplementIndex) = _
                    CSng(pFeature2.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Then
                .Value(intSupplementIndex) = _
                    CInt(pFeature2.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Then
                .Value(intSupplementIndex) = _
                    CShort(pFeature2.Value(intSupplementIdx))
              ElseIf pSupplementField.Type = _
              ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                .Value(intSupplementIndex) = _
                    CStr(pFeature2.Value(intSupplementIdx))
              End If
            End If
          End With

          ' Insert the feature buffer into the geodatabase table.
          intErrTracker = 14
          pSvInsertRowCursor.InsertRow(pRowBuffer)

          pFeature2 = pFCursor.NextFeature
        End While

        intErrTracker = 15
        pFeature1 = pFeatureCursor.NextFeature

        blnFirstTime = Not blnFirstTime
        If blnFirstTime = True Then
          pBar.PerformStep()
          Application.DoEvents()
        End If
      End While

      ' Flush changes to table buffer to the table on disk.
      intErrTracker = 16
      ' The flush must come before the merge, which reads and edits this same table.
      pSvInsertRowCursor.Flush()

      ' Remove duplicate vector entries and sum areas.
      intErrTracker = 17
      ' The merge filters only on SubBasinId and RainCode, not on BasinId, so rows from different
      ' basins that share a sub basin ID are summed together.
      SumRemoveDuplicates(pTable, pSubBasinIds, m_strRainCode, pBar, DuplicateType.Rainfall)

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateRainfall"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "Validate the rainfall and sub basins shapefiles."
  ' ----------------------------------------------------------------------
  ' Validate the rainfall and sub basins shapefiles.
  ' ----------------------------------------------------------------------
  Friend Function ValidateRainfall(ByRef InputParams As CInputParams, ByRef pRainfallFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                  ByRef pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean

    ' Runs the same checks as ValidateLandUse on the rainfall and sub basins classes, and also
    ' writes each failure to the log with the offending type or field name. It sets
    ' m_blnRainfallFieldIsNumeric, which SetupRainfallFields, UpdateRainfall and
    ' SumRemoveDuplicates read. An exception returns False through blnContinue.
    Dim intErrTracker As Int32
    Dim intFldIdx As Integer
    Dim pFld As ESRI.ArcGIS.Geodatabase.IField
    Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
    Dim blnContinue As Boolean
    Dim strRainAlias As String
    Dim RainGeoType As ESRI.ArcGIS.Geometry.esriGeometryType
    Dim SubGeoType As ESRI.ArcGIS.Geometry.esriGeometryType
    Dim strRainField As String
    Dim strSubBasinsAlias As String
    Dim strSubField As String

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      blnContinue = False

      ' Make sure that the shapefiles contain polygons.
      ' Rainfall
      strRainAlias = pRainfallFClass.AliasName
      ' Properties of both classes are read up front. If either class is Nothing, this throws at
      ' step 1 and the function returns False.
      RainGeoType = pRainfallFClass.ShapeType
      SubGeoType = pSubBasinsFClass.ShapeType
      strRainField = InputParams.RainField
      strSubBasinsAlias = pSubBasinsFClass.AliasName
      strSubField = InputParams.SubBasinsField

      intErrTracker = 2
      pDS = pRainfallFClass
      If RainGeoType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the rainfall shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strRainAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Rainfall Shapefile")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strRainAlias & _
                                    " of type " & RainGeoType)
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 3
      intFldIdx = pRainfallFClass.FindField(strRainField)
      If intFldIdx = -1 Then
        MsgBox("The rainfall shapefile is missing the '" & _
               strRainField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pRainfallFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & strRainField, _
               MsgBoxStyle.Exclamation, "Rainfall Field")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strRainAlias & _
                                    " has no field named " & strRainField)
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 4
      pFld = pRainfallFClass.Fields.Field(intFldIdx)
      ' As for land use: Double and Single count as numeric, String as text, and every other type
      ' is refused.
      Select Case pFld.Type
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
          m_blnRainfallFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
          m_blnRainfallFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
          m_blnRainfallFieldIsNumeric = False
        Case Else
          MsgBox("The type of the '" & strRainField & "' field in the rainfall shapefile" & vbCrLf & _
                 "should be character or decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                 "Filename: " & pRainfallFClass.AliasName & vbCrLf & _
                 "Path: " & pDS.Workspace.PathName & vbCrLf & _
                 "Field name: " & strRainField, _
                 MsgBoxStyle.Exclamation, "Rainfall Field")
          g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
          g_CLogMessage.LogMessageNew("Error: " & strRainAlias & _
                                      " field type is " & pFld.Type)
          ValidateRainfall = False
          Exit Function
      End Select

      ' Subbasins
      intErrTracker = 5
      pDS = pSubBasinsFClass
      If SubGeoType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strSubBasinsAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strSubBasinsAlias & _
                                    " of type " & SubGeoType)
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 6
      ' BasinId is required in the sub basins class because UpdateRainfall copies it from each
      ' feature into the table.
      intFldIdx = pSubBasinsFClass.FindField(m_strBasinId)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strSubBasinsAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strSubBasinsAlias & _
                                    " has no field named BasinId")
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 7
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strSubBasinsAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strSubBasinsAlias & _
                                    " field type is " & pFld.Type)
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 8
      ' The sub basin ID field named in the settings must exist and be text, since the rows and
      ' the merge filters use it as a quoted string.
      intFldIdx = pSubBasinsFClass.FindField(strSubField)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the '" & _
               strSubField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strSubBasinsAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & strSubField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strSubBasinsAlias & _
                                    " has no field named " & strSubField)
        ValidateRainfall = False
        Exit Function
      End If
      intErrTracker = 9
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the '" & strSubField & "' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & strSubBasinsAlias & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & strSubField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
        g_CLogMessage.LogMessageNew("Error: " & strSubBasinsAlias & _
                                    " field type is " & pFld.Type)
        ValidateRainfall = False
        Exit Function
      End If

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
      g_CLogMessage.LogMessageNew("Leaving")
      blnContinue = True

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateRainfall"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

    ' Early failure paths have already set the result to False. This line returns True only when
    ' every check passed.
    Return blnContinue

  End Function
#End Region

#Region "Update soils table."
  ' ----------------------------------------------------------------------
  ' Update soils table.
  ' ----------------------------------------------------------------------
  Friend Sub UpdateSoils(ByVal InputParams As CInputParams, ByRef pBar As ProgressBar)

    ' Performs the same overlay as UpdateLandUse for soils into TempSoilData, limited to sub
    ' basins of the major basin and with no supplement column. Unlike land use and rainfall, it
    ' checks g_blnCancelled after each sub basin. On cancel it clears g_blnNoErrors and returns
    ' before the flush and the merge.
    Dim CGDB As cvlGIS.CGDB
    Dim pCGeometry As cvlGIS.CGeometry
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pSoilFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
    Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
    Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pRowBuffer As ESRI.ArcGIS.Geodatabase.IRowBuffer
    Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pFeature1 As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pFeature2 As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pIntersectGeometry As ESRI.ArcGIS.Geometry.IGeometry
    Dim pGeometry1 As ESRI.ArcGIS.Geometry.IGeometry
    Dim pGeometry2 As ESRI.ArcGIS.Geometry.IGeometry
    ' IDs of the visited sub basins. The merge uses them to visit the same sub basins again.
    Dim pSubBasinIds As System.Collections.Specialized.StringCollection
    Dim dblNumberValue As Double
    Dim strStringValue As String
    Dim strMajorBasinId As String
    Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
    Dim pTableFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim pSvInsertRowCursor As ESRI.ArcGIS.Geodatabase.ICursor
    Dim lngTempArea As Long
    Dim intSoilFieldIdx As Integer
    Dim intSBsIdFieldIdx As Integer
    Dim intBasinIdIdx As Integer
    Dim intSubBasinIdIdx As Integer
    Dim intSoilIdx As Integer
    Dim intAreaIdx As Integer
    Dim blnFirstTime As Boolean
    Dim strSubBasinId As String
    Dim intErrTracker As Int32
    Dim pIntersectArea As ESRI.ArcGIS.Geometry.IArea

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)
      pCGeometry = New cvlGIS.CGeometry(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      ' Open the soils and sub basins shapefiles.
      pSoilFClass = CGDB.OpenFClassFromShapefile(InputParams.SoilsFolderPath, _
                                                 InputParams.SoilsShapefileName)
      pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                      InputParams.SubBasinsShapefileName)

      ' Validate the information in the input shapefiles.
      If ValidateSoils(InputParams, pSoilFClass, pSubBasinsFClass) = False Then
        ' ValidateSoils sets m_blnSoilsFieldIsNumeric before SetupSoilFields reads it to type the
        ' SoilCode column.
        g_blnNoErrors = False
        Exit Sub
      End If

      ' Collect the Id's of the subbasins.
      pSubBasinIds = New System.Collections.Specialized.StringCollection

      ' Initialize the soils code value.
      strStringValue = ""

      ' Set up the progress bar.
      intErrTracker = 2
      With pBar
        .Minimum = 0
        .Maximum = pSubBasinsFClass.FeatureCount(Nothing)
        .Value = 1
        .Step = 1
      End With

      ' Create soils spatial filter
      pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
      With pSpatialFilter
        .GeometryField = "SHAPE"
        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
      End With

      ' Get the field index values.
      intErrTracker = 3
      intSoilFieldIdx = pSoilFClass.FindField(InputParams.SoilsField)
      intSBsIdFieldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)

      ' Set up the table and the cursor.
      intErrTracker = 4
      ' Soils have no optional supplement, so the schema is always four columns.
      pTableFields = SetupSoilFields()
      pTable = CGDB.CreateDBFTable(Nothing, InputParams.OutputFolderPath, _
                                   m_strTempSoilData, pTableFields)
      pSvInsertRowCursor = pTable.Insert(True)
      pRowBuffer = pTable.CreateRowBuffer

      ' Get the field names
      intErrTracker = 5
      With pTable
        intBasinIdIdx = .FindField(m_strBasinId)
        intSubBasinIdIdx = .FindField(m_strSubBasinId)
        intSoilIdx = .FindField(m_strSoilCode)
        intAreaIdx = .FindField(m_strAreaSF)
      End With

      ' Save the major basin ID.
      intErrTracker = 6
      strMajorBasinId = InputParams.MajorBasinId

      pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
      ' Quote doubling as in UpdateLandUse. Only sub basins of the configured major basin are
      ' overlaid.
      pQueryFilter.WhereClause = m_strBasinId _
                                 & " = '" & Replace(strMajorBasinId, "'", "''") & "'"
      pFeatureCursor = pSubBasinsFClass.Search(pQueryFilter, False)

      ' Isolate the desired subbasin polygon.
      intErrTracker = 7
      blnFirstTime = True
      pFeature1 = pFeatureCursor.NextFeature

      ' Process all polygons in the selected major basin.
      While Not pFeature1 Is Nothing

        ' Store the current sub basin ID (needed later).
        intErrTracker = 8
        strSubBasinId = pFeature1.Value(intSBsIdFieldIdx)
        pSubBasinIds.Add(strSubBasinId)

        ' Get the geometry from the feature buffer.
        pGeometry1 = pFeature1.ShapeCopy
        ' A simplified copy is used, so the stored sub basin shape is not changed.
        pCGeometry.SimplifyCvl(pGeometry1, False, False, False, True)

        ' Search for all of the soil polygons in
        ' the current sub basin.
        intErrTracker = 9
        pSpatialFilter.Geometry = pGeometry1
        pFCursor = pSoilFClass.Search(pSpatialFilter, False)
        pFeature2 = pFCursor.NextFeature

        ' Intersect the polygons from the two shapefiles.
        While Not pFeature2 Is Nothing

          ' Save the soils code value.
          intErrTracker = 10
          If m_blnSoilsFieldIsNumeric = True Then
            dblNumberValue = pFeature2.Value(intSoilFieldIdx)   ' soils code value
          Else
            strStringValue = pFeature2.Value(intSoilFieldIdx)   ' soils code value
          End If

          ' Get the soils geodatabase feature copy.
          pGeometry2 = pFeature2.ShapeCopy
          pCGeometry.SimplifyCvl(pGeometry2, False, False, False, True)

          ' Intersect the geodatabase polygons.
          intErrTracker = 11
          pIntersectGeometry = pCGeometry.IntersectCvl(pGeometry1, pGeometry2, _
                              ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension, False)

          ' Get the area of the intersected soil/sub basin polygon.
          pIntersectArea = pIntersectGeometry
          ' Rounded to a whole unit on assignment to the Long, so a sliver under half a unit is
          ' recorded as 0 and still inserted.
          lngTempArea = pIntersectArea.Area              ' area of intersected soil/sub basin polygon

          ' Set the feature buffer's values.
          intErrTracker = 12
          With pRowBuffer
            ' BasinId comes from the settings value, not from each feature, as in UpdateLandUse.
            .Value(intBasinIdIdx) = strMajorBasinId      ' Major Basin Id number
            .Value(intSubBasinIdIdx) = strSubBasinId    ' Sub Basin Id number
            If m_blnSoilsFieldIsNumeric = True Then
              .Value(intSoilIdx) = dblNumberValue        ' soils code value
            Else
              .Value(intSoilIdx) = strStringValue        ' soils code value
            End If
            .Value(intAreaIdx) = lngTempArea             ' intersected soil/sub basin polygon area
          End With

          ' Insert the feature buffer into the geodatabase table.
          intErrTracker = 13
          pSvInsertRowCursor.InsertRow(pRowBuffer)

          pFeature2 = pFCursor.NextFeature
        End While

        intErrTracker = 14
        pFeature1 = pFeatureCursor.NextFeature
        blnFirstTime = Not blnFirstTime
        If blnFirstTime = True Then
          pBar.PerformStep()
          Application.DoEvents()
        End If

        ' If the user has cancelled the operation, exit.
        intErrTracker = 15
        ' The test runs after the progress step, so a cancel takes effect only once the current
        ' sub basin's rows have been buffered.
        If g_blnCancelled = True Then
          g_blnNoErrors = False
          Exit Sub
        End If
      End While

      ' Flush changes to table buffer to the table on disk.
      intErrTracker = 16
      ' The flush must come before the merge. It is skipped on the cancel path above.
      pSvInsertRowCursor.Flush()

      ' Remove duplicate vector entries and sum areas.
      intErrTracker = 17
      ' Merges rows per sub basin and soil code. The soils numeric flag decides whether codes are
      ' quoted.
      SumRemoveDuplicates(pTable, pSubBasinIds, m_strSoilCode, pBar, DuplicateType.Soils)

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSoils"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "Validate the soils and sub basins shapefiles."
  ' ----------------------------------------------------------------------
  ' Validate the soils and sub basins shapefiles.
  ' ----------------------------------------------------------------------
  Friend Function ValidateSoils(ByRef InputParams As CInputParams, ByRef pSoilFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                ByRef pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean

    ' Checks that soils is a polygon class whose configured code field is Double, Single or
    ' String, and that sub basins is a polygon class with text BasinId and sub basin ID fields. It
    ' sets m_blnSoilsFieldIsNumeric on the way. The first failure shows a message and returns
    ' False.
    Dim intErrTracker As Int32
    Dim intFldIdx As Integer
    Dim pFld As ESRI.ArcGIS.Geodatabase.IField
    Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
    Dim blnContinue As Boolean

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
      g_CLogMessage.LogMessageNew("Entering")
      blnContinue = False

      ' Make sure that the shapefiles contain polygons.
      intErrTracker = 1
      pDS = pSoilFClass
      If pSoilFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the soils shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSoilFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Soils Shapefile")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 2
      intFldIdx = pSoilFClass.FindField(InputParams.SoilsField)
      If intFldIdx = -1 Then
        MsgBox("The soils shapefile is missing the '" & _
               InputParams.SoilsField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSoilFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SoilsField, _
               MsgBoxStyle.Exclamation, "Soils Field")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 3
      pFld = pSoilFClass.Fields.Field(intFldIdx)
      ' Integer soil code fields are refused. Double and Single set the numeric flag, and String
      ' clears it.
      Select Case pFld.Type
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
          m_blnSoilsFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
          m_blnSoilsFieldIsNumeric = True
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
          m_blnSoilsFieldIsNumeric = False
        Case Else
          MsgBox("The type of the '" & InputParams.SoilsField & "' field in the soil shapefile" & vbCrLf & _
                 "should be character or decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                 "Filename: " & pSoilFClass.AliasName & vbCrLf & _
                 "Path: " & pDS.Workspace.PathName & vbCrLf & _
                 "Field name: " & InputParams.SoilsField, _
                 MsgBoxStyle.Exclamation, "Soils Field")
          ValidateSoils = False
          Exit Function
      End Select

      intErrTracker = 4
      pDS = pSubBasinsFClass
      If pSubBasinsFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 5
      ' BasinId must be text because UpdateSoils filters on it with a quoted where clause.
      intFldIdx = pSubBasinsFClass.FindField(m_strBasinId)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 6
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 7
      intFldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the '" & _
               InputParams.SubBasinsField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateSoils = False
        Exit Function
      End If
      intErrTracker = 8
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the '" & InputParams.SubBasinsField & "' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateSoils = False
        Exit Function
      End If

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
      g_CLogMessage.LogMessageNew("Leaving")
      blnContinue = True

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSoils"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

    ' Returns True only when all checks passed; failed checks and exceptions return False.
    Return blnContinue

  End Function
#End Region

#Region "UpdateTc()"
  ' ----------------------------------------------------------------------
  ' UpdateTc()
  ' ----------------------------------------------------------------------
  Friend Sub UpdateTc(ByVal InputParams As CInputParams, _
                      ByRef pBar As ProgressBar)

    ' Edits the Tc shapefile in place through an update cursor. Each line's Length field receives
    ' the line's length. If a sub basin polygon contains the whole line, the line's BasinId and Tc
    ' ID fields receive that sub basin's BasinId and sub basin ID. Lines not inside a single sub
    ' basin keep their previous IDs but still get a new length. Every Tc feature is processed,
    ' with one progress step each, and there is no cancel check.
    Dim CGDB As cvlGIS.CGDB
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pTcFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
    Dim dblLength As Double
    Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
    Dim pLine As ESRI.ArcGIS.Geometry.IPolyline
    Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pSBsCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pSBsFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim strMajorIdValue As String
    Dim strSBsIdValue As String
    Dim intLengthIdx As Integer
    Dim intMajIdIdx As Integer
    Dim intSBsIdIdx As Integer
    Dim intTcMajIdIdx As Integer
    Dim intTcIdIdx As Integer
    Dim intErrTracker As Int32

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, _
                             g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      ' Open the Tc and sub basins shapefiles.
      pTcFClass = CGDB.OpenFClassFromShapefile(InputParams.TcFolderPath, _
                                               InputParams.TcShapefileName)
      pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, _
                                                      InputParams.SubBasinsShapefileName)

      ' Validate the information in the input shapefiles.
      If ValidateTc(InputParams, pTcFClass, pSubBasinsFClass) = False Then
        g_blnNoErrors = False
        Exit Sub
      End If

      ' Set up the progress bar.
      intErrTracker = 2
      With pBar
        .Minimum = 0
        ' The bar is sized by the Tc feature count, because this loop steps once per line rather
        ' than once per two sub basins.
        .Maximum = pTcFClass.FeatureCount(Nothing)
        .Value = 1
        .Step = 1
      End With

      pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
      With pSpatialFilter
        .GeometryField = "SHAPE"
        ' With Within, a sub basin is returned only when the whole query line lies inside it, so a
        ' line that crosses a sub basin boundary matches none.
        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin
      End With

      ' Get the field index values.
      With pSubBasinsFClass
        ' The source indexes in the sub basins class were validated by ValidateTc, which also
        ' required text types on both sides of the copy.
        intMajIdIdx = .FindField(m_strBasinId)
        intSBsIdIdx = .FindField(InputParams.SubBasinsField)
      End With

      intErrTracker = 3
      With pTcFClass
        intLengthIdx = .FindField(m_strLength)
        intTcMajIdIdx = .FindField(m_strBasinId)
        intTcIdIdx = .FindField(InputParams.TcField)
      End With

      ' Set the values in the features.
      intErrTracker = 4
      ' Update(Nothing, False) visits every Tc feature. Changes are written back through
      ' UpdateFeature on the same cursor.
      pFeatureCursor = pTcFClass.Update(Nothing, False)
      pFeature = pFeatureCursor.NextFeature
      While Not pFeature Is Nothing

        intErrTracker = 5
        pGeometry = pFeature.ShapeCopy
        ' The cast to IPolyline holds because ValidateTc required polyline geometry.
        pLine = pGeometry

        ' Set the Tc feature's length property.
        intErrTracker = 6
        ' The length is in the units of the shapefile's spatial reference and is stored unrounded
        ' in the Double or Single Length field.
        dblLength = pLine.Length
        pFeature.Value(intLengthIdx) = dblLength

        ' Get the corresponding sub basin polygon.
        intErrTracker = 7
        pSpatialFilter.Geometry = pLine

        pSBsCursor = pSubBasinsFClass.Search(pSpatialFilter, False)
        ' Only the first matching sub basin is read. If sub basins overlap, the one chosen depends
        ' on cursor order.
        pSBsFeature = pSBsCursor.NextFeature

        If Not pSBsFeature Is Nothing Then

          intErrTracker = 8
          strMajorIdValue = pSBsFeature.Value(intMajIdIdx)
          strSBsIdValue = pSBsFeature.Value(intSBsIdIdx)

          ' Set the TC feature's values.
          pFeature.Value(intTcMajIdIdx) = strMajorIdValue
          ' The sub basin ID is written into the field named by TcField, which ValidateTc required
          ' to be text.
          pFeature.Value(intTcIdIdx) = strSBsIdValue

        End If

        intErrTracker = 9
        ' UpdateFeature is called for every feature, including those with no containing sub basin,
        ' so the new length is always saved.
        pFeatureCursor.UpdateFeature(pFeature)

        intErrTracker = 10
        pFeature = pFeatureCursor.NextFeature
        pBar.PerformStep()
        Application.DoEvents()
      End While

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateTc"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "Validate the Tc and sub basins shapefiles."
  ' ----------------------------------------------------------------------
  ' Validate the Tc and sub basins shapefiles.
  ' ----------------------------------------------------------------------
  Friend Function ValidateTc(ByRef InputParams As CInputParams, ByRef pTcFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                             ByRef pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean

    ' Checks that the Tc class is polyline with a text TcField, a text BasinId and a Double or
    ' Single Length field. It then checks that sub basins is polygon with text BasinId and sub
    ' basin ID fields. The first failure shows a message and returns False. No module flag is set,
    ' because UpdateTc writes fixed types.
    Dim intErrTracker As Int32
    Dim intFldIdx As Integer
    Dim pFld As ESRI.ArcGIS.Geodatabase.IField
    Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
    Dim blnContinue As Boolean

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
      g_CLogMessage.LogMessageNew("Entering")
      blnContinue = False

      ' Make sure that the Tc shapefile contains lines.
      intErrTracker = 1
      pDS = pTcFClass
      If pTcFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
        MsgBox("The geometry type of the Tc shapefile is not polyline." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Tc Shapefile")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 2
      intFldIdx = pTcFClass.FindField(InputParams.TcField)
      If intFldIdx = -1 Then
        MsgBox("The Tc shapefile is missing the '" & _
               InputParams.TcField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.TcField, _
               MsgBoxStyle.Exclamation, "Tc Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 3
      pFld = pTcFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the '" & InputParams.TcField & "' field in the Tc shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.TcField, _
               MsgBoxStyle.Exclamation, "Tc Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 5
      intFldIdx = pTcFClass.FindField(m_strBasinId)
      If intFldIdx = -1 Then
        MsgBox("The Tc shapefile is missing the 'BasinId' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Tc Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 6
      pFld = pTcFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the 'BasinId' field in the Tc shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Tc Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 7
      intFldIdx = pTcFClass.FindField(m_strLength)
      If intFldIdx = -1 Then
        MsgBox("The Tc shapefile is missing the 'Length' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pTcFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: Length", _
               MsgBoxStyle.Exclamation, "Tc Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 8
      pFld = pTcFClass.Fields.Field(intFldIdx)
      ' The empty Case bodies accept Double and Single. Any other type falls to Case Else and
      ' fails.
      Select Case pFld.Type
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
        Case Else
          MsgBox("The type of the 'Length' field in the Tc shapefile" & vbCrLf & _
                 "should be decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                 "Filename: " & pTcFClass.AliasName & vbCrLf & _
                 "Path: " & pDS.Workspace.PathName & vbCrLf & _
                 "Field name: Length", _
                 MsgBoxStyle.Exclamation, "Tc Field")
          ValidateTc = False
          Exit Function
      End Select

      intErrTracker = 9
      pDS = pSubBasinsFClass
      ' Sub basins must be polygons for the Within search in UpdateTc to find containing areas.
      If pSubBasinsFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Sub Basins Shapefile")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 10
      intFldIdx = pSubBasinsFClass.FindField(m_strBasinId)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the 'BasinId' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 11
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the 'BasinId' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: BasinId", _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 12
      intFldIdx = pSubBasinsFClass.FindField(InputParams.SubBasinsField)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the '" & _
               InputParams.SubBasinsField & "' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateTc = False
        Exit Function
      End If
      intErrTracker = 13
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      If pFld.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgBox("The type of the '" & InputParams.SubBasinsField & "' field in the sub basins shapefile" & vbCrLf & _
               "should be character.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: " & InputParams.SubBasinsField, _
               MsgBoxStyle.Exclamation, "Sub Basins Field")
        ValidateTc = False
        Exit Function
      End If

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
      g_CLogMessage.LogMessageNew("Leaving")
      blnContinue = True

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateTc"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

    ' True only after every check passed. Every other path returns False.
    Return blnContinue

  End Function
#End Region

#Region "UpdateSubBasins()"
  ' ----------------------------------------------------------------------
  ' UpdateSubBasins()
  ' ----------------------------------------------------------------------
  Friend Sub UpdateSubBasins(ByVal InputParams As CInputParams, _
                             ByRef pBar As ProgressBar)

    ' Writes each sub basin polygon's area, in the units of its spatial reference, into its AreaSF
    ' field through an update cursor covering every feature in all basins. It checks
    ' g_blnCancelled after each feature and returns with g_blnNoErrors cleared when it is set.
    Dim CGDB As cvlGIS.CGDB
    Dim pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim pArea As ESRI.ArcGIS.Geometry.IArea
    Dim dblAreaSF As Double
    Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
    Dim intAreaSFFldIdx As Integer
    Dim intErrTracker As Int32

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      CGDB = New cvlGIS.CGDB(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      ' Open the sub basins shapefile.
      pSubBasinsFClass = CGDB.OpenFClassFromShapefile(InputParams.SubBasinsFolderPath, InputParams.SubBasinsShapefileName)

      ' Validate the information in the input shapefile.
      If ValidateSubBasins(InputParams, pSubBasinsFClass) = False Then
        ' ValidateSubBasins checks only the geometry type and the AreaSF field. The ID fields are
        ' not needed here.
        g_blnNoErrors = False
        Exit Sub
      End If

      ' Set up the progress bar.
      intErrTracker = 2
      With pBar
        .Minimum = 0
        ' One step per feature, sized by the full feature count.
        .Maximum = pSubBasinsFClass.FeatureCount(Nothing)
        .Value = 1
        .Step = 1
      End With

      ' Get the field index value.
      intErrTracker = 3
      intAreaSFFldIdx = pSubBasinsFClass.FindField(m_strAreaSF)
      pFeatureCursor = pSubBasinsFClass.Update(Nothing, False)

      ' Set the areas in the features.
      intErrTracker = 4
      pFeature = pFeatureCursor.NextFeature
      While Not pFeature Is Nothing

        intErrTracker = 5
        pGeometry = pFeature.ShapeCopy
        pArea = pGeometry
        intErrTracker = 6
        ' The full Double is stored, unlike the overlay tables, where the area is rounded through
        ' a Long first.
        dblAreaSF = pArea.Area

        pFeature.Value(intAreaSFFldIdx) = dblAreaSF
        ' Each feature is written back through the update cursor before the next is fetched.
        pFeatureCursor.UpdateFeature(pFeature)

        intErrTracker = 7
        pFeature = pFeatureCursor.NextFeature
        pBar.PerformStep()
        Application.DoEvents()

        intErrTracker = 8
        ' The test runs after the current feature has been written, so a cancel stops before the
        ' next feature.
        If g_blnCancelled = True Then
          g_blnNoErrors = False
          Exit Sub
        End If
      End While

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.UpdateSubBasins"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "SumRemoveDuplicates()"
  ' ----------------------------------------------------------------------
  ' SumRemoveDuplicates()
  ' ----------------------------------------------------------------------
  Friend Sub SumRemoveDuplicates(ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                                 ByVal scSubBasinIds As System.Collections.Specialized.StringCollection, _
                                 ByVal strTargetField As String, ByRef pBar As ProgressBar, _
                                 ByVal DupType As DuplicateType)

    ' Merges rows of a freshly written overlay table. For each sub basin ID it reads the target
    ' column of every row with that ID and asks RemoveStringDuplicates which values repeat. For
    ' each repeated value it sums AreaSF over the matching rows, writes the sum into the first row
    ' and deletes the rest. Afterwards each sub basin should hold one row per code. DupType
    ' chooses which module numeric flag governs quoting of the code. Exceptions are logged and
    ' clear g_blnNoErrors.
    Dim blnRemoveOption As Boolean
    Dim blnFirstTime As Boolean
    ' Holds the target values of one sub basin as strings. It is rebuilt for each ID.
    Dim vecTargetValues As Collection
    Dim vecDuplicates As Collection
    Dim vecUnique As Collection
    Dim CSystem As cvlGIS.CSystem
    ' Per-row and running area totals. They are Double so the merged sum keeps its full value
    ' before it is written back.
    Dim dblTempArea As Double
    Dim dblSumArea As Double
    Dim intCount As Integer
    Dim intDuplicateCnt As Integer
    Dim intIdx As Integer
    Dim intNum As Integer
    Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
    Dim pFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
    Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
    Dim strSubBasinId As String
    Dim strDuplicate As String
    Dim strSBIdWhere As String
    Dim strTargetWhere As String
    Dim intTargetIdx As Integer
    Dim intAreaIdx As Integer
    Dim intErrTracker As Int32

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      ' CSystem supplies RemoveStringDuplicates. blnRemoveOption is never assigned, so it is
      ' always passed as False.
      CSystem = New cvlGIS.CSystem(g_CLogMessage.CallingFunction, _
                                   g_CLogMessage.LogCategory, g_CLogMessage.LogPath)

      pFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
      ' The target column is the code column named by the caller. Its values are read as strings
      ' below, whatever the column type.
      intTargetIdx = pTable.FindField(strTargetField)
      intAreaIdx = pTable.FindField(m_strAreaSF)

      ' Get the records for each sub basin.
      intErrTracker = 2
      blnFirstTime = True
      ' One pass per ID in the order collected. An empty list leaves the table unchanged.
      For intIdx = 0 To scSubBasinIds.Count - 1

        intErrTracker = 3
        ' The same ID string that went into each row. It is quoted with apostrophes doubled, so it
        ' matches the stored value exactly.
        strSubBasinId = scSubBasinIds(intIdx)

        ' Build query filter where clause.
        pFilter.WhereClause = m_strSubBasinId & " = '" & Replace(strSubBasinId, "'", "''") & "'"

        ' Get the table cursor.
        intErrTracker = 4
        pCursor = pTable.Search(pFilter, False)
        pRow = pCursor.NextRow

        ' Add the desired field to the vector.
        vecTargetValues = New Collection
        While Not pRow Is Nothing

          ' Save the target field value.
          intErrTracker = 5
          ' A numeric code becomes its string form here, for example 11.0 reads as "11", and that
          ' text is later placed unquoted in the where clause.
          strDuplicate = pRow.Value(intTargetIdx)
          vecTargetValues.Add(strDuplicate, Nothing, Nothing, Nothing)
          pRow = pCursor.NextRow
        End While

        ' Find the duplicate vector entries.
        intErrTracker = 6
        vecDuplicates = New Collection
        ' Only the values that RemoveStringDuplicates places in vecDuplicates drive the merging
        ' below.
        vecUnique = CSystem.RemoveStringDuplicates(vecTargetValues, _
                                                   blnRemoveOption, vecDuplicates)

        ' If there are no duplicates, continue.
        intErrTracker = 7
        If vecDuplicates.Count > 0 Then

          ' Build a where clause component using the target field
          ' value with the current sub basin id.
          For intNum = 1 To vecDuplicates.Count

            intErrTracker = 8
            ' VB Collection items are 1-based, hence the loop from 1 to Count.
            strDuplicate = vecDuplicates.Item(intNum)
            strSBIdWhere = m_strSubBasinId & " = '" & Replace(strSubBasinId, "'", "''") & "'"

            intErrTracker = 9
            strTargetWhere = ""
            ' The numeric flag set by the matching validator decides the quoting: a numeric code
            ' 11 gives LuCode = 11, while a text code gives LuCode = '11' with any apostrophes
            ' doubled.
            Select Case DupType
              Case DuplicateType.LandUse
                ' Build the where clause for the land use code value.
                If m_blnLandUseFieldIsNumeric = True Then
                  strTargetWhere = strTargetField & " = " & strDuplicate
                Else
                  strTargetWhere = strTargetField & " = '" & Replace(strDuplicate, "'", "''") & "'"
                End If
              Case DuplicateType.Soils
                ' Build the where clause for the soil type value.
                If m_blnSoilsFieldIsNumeric = True Then
                  strTargetWhere = strTargetField & " = " & strDuplicate
                Else
                  strTargetWhere = strTargetField & " = '" & Replace(strDuplicate, "'", "''") & "'"
                End If
              Case DuplicateType.Rainfall
                ' Build the where clause for the rainfall code value.
                If m_blnRainfallFieldIsNumeric = True Then
                  strTargetWhere = strTargetField & " = " & strDuplicate
                Else
                  strTargetWhere = strTargetField & " = '" & Replace(strDuplicate, "'", "''") & "'"
                End If
            End Select

            ' Get the records with duplicate target values but
            ' for the current sub basin id.
            pFilter.WhereClause = strSBIdWhere & " AND " & strTargetWhere
            ' The filter combines the sub basin and the code, so only rows of this sub basin with
            ' this code are summed and collapsed.
            intCount = pTable.RowCount(pFilter)
            intErrTracker = 10
            pCursor = pTable.Search(pFilter, False)

            ' Read all records with the duplicate value,
            ' summing their areas for entry in the first record.
            pRow = pCursor.NextRow
            ' The sum is taken in a separate read pass because the update pass below deletes rows
            ' as it goes.
            dblSumArea = 0
            While Not pRow Is Nothing
              intErrTracker = 11
              dblTempArea = CDbl(pRow.Value(intAreaIdx))
              dblSumArea = dblSumArea + dblTempArea
              pRow = pCursor.NextRow
            End While

            ' Update the edited row.
            intErrTracker = 12
            intDuplicateCnt = 1
            ' A new update cursor with the same filter visits the same rows: the first receives
            ' the total and every later one is deleted. Example: areas 400 and 120 for code 11
            ' leave one row with 520.
            pCursor = pTable.Update(pFilter, False)
            pRow = pCursor.NextRow
            intErrTracker = 13
            While Not pRow Is Nothing

              ' Update and save the first record, delete the rest.
              If intDuplicateCnt = 1 Then
                intErrTracker = 14
                pRow.Value(intAreaIdx) = dblSumArea
                pCursor.UpdateRow(pRow)

              Else
                intErrTracker = 15
                pCursor.DeleteRow()
              End If

              intErrTracker = 16
              pRow = pCursor.NextRow
              intDuplicateCnt = intDuplicateCnt + 1
            End While
            intErrTracker = 17

          Next intNum
        End If

        intErrTracker = 18
        ' Same every-second-ID stepping as the overlay loops, so this phase adds about half the
        ' sub basin count to the bar.
        blnFirstTime = Not blnFirstTime
        If blnFirstTime = True Then
          pBar.PerformStep()
          Application.DoEvents()
        End If
      Next intIdx

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
      g_CLogMessage.LogMessageNew("Leaving")

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SumRemoveDuplicates"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

  End Sub
#End Region

#Region "Validate the sub basins shapefile."
  ' ----------------------------------------------------------------------
  ' Validate the sub basins shapefile.
  ' ----------------------------------------------------------------------
  Friend Function ValidateSubBasins(ByRef InputParams As CInputParams, _
                                    ByRef pSubBasinsFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean

    ' Checks that sub basins is a polygon class with an AreaSF field of type Double or Single.
    ' That is all UpdateSubBasins needs. The first failure shows a message and returns False, and
    ' an exception also returns False.
    Dim intErrTracker As Int32
    Dim intFldIdx As Integer
    Dim pFld As ESRI.ArcGIS.Geodatabase.IField
    Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
    Dim blnContinue As Boolean

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
      g_CLogMessage.LogMessageNew("Entering")
      blnContinue = False

      ' Make sure that the shapefile contains polygons.
      intErrTracker = 1
      pDS = pSubBasinsFClass
      If pSubBasinsFClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
        MsgBox("The geometry type of the sub basins shapefile is not polygon." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName, _
               MsgBoxStyle.Exclamation, "Sub basins Shapefile")
        ValidateSubBasins = False
        Exit Function
      End If
      intErrTracker = 2
      intFldIdx = pSubBasinsFClass.FindField(m_strAreaSF)
      If intFldIdx = -1 Then
        MsgBox("The sub basins shapefile is missing the 'AreaSF' field." & vbCrLf & _
               "Please remedy this error and begin again." & vbCrLf & vbCrLf & _
               "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
               "Path: " & pDS.Workspace.PathName & vbCrLf & _
               "Field name: AreaSF", _
               MsgBoxStyle.Exclamation, "Sub basins Field")
        ValidateSubBasins = False
        Exit Function
      End If
      intErrTracker = 3
      pFld = pSubBasinsFClass.Fields.Field(intFldIdx)
      ' The empty Case bodies accept Double and Single. Other types are refused, because a
      ' fractional area is written into this field.
      Select Case pFld.Type
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
        Case Else
          MsgBox("The type of the 'AreaSF' field in the sub basins shapefile" & vbCrLf & _
                 "should be decimal.  Please remedy this error and begin again." & vbCrLf & vbCrLf & _
                 "Filename: " & pSubBasinsFClass.AliasName & vbCrLf & _
                 "Path: " & pDS.Workspace.PathName & vbCrLf & _
                 "Field name: AreaSF", _
                 MsgBoxStyle.Exclamation, "Sub basins Field")
          ValidateSubBasins = False
          Exit Function
      End Select

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
      g_CLogMessage.LogMessageNew("Leaving")
      blnContinue = True

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.ValidateSubBasins"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False

    End Try

    ' True only when both checks passed.
    Return blnContinue

  End Function
#End Region

#Region "Set up the table."
  ' ----------------------------------------------------------------------
  ' Set up the table.
  ' ----------------------------------------------------------------------
  Private Function SetupLandUseFields(ByVal blnSupplement As Boolean, _
                                      ByRef pSuppField As ESRI.ArcGIS.Geodatabase.IField) As ESRI.ArcGIS.Geodatabase.IFields

    ' Builds the field list for TempLuData. BasinId is text of width 2 and SubBasinId text of
    ' width 10. LuCode is Double or text of width 10, according to m_blnLandUseFieldIsNumeric.
    ' AreaSF is Double of width 12 with no decimals, and Supplement is added when one exists,
    ' copied from the source field. If any step throws, the error is logged and Nothing is
    ' returned, and UpdateLandUse passes that result on to CreateDBFTable.
    Dim intErrTracker As Int32
    Dim pField As ESRI.ArcGIS.Geodatabase.IField
    Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
    Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupLandUseFields"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      pFields = New ESRI.ArcGIS.Geodatabase.Fields
      pFieldsEdit = pFields

      ' Include the supplement field, if one exists.
      If blnSupplement = True Then
        ' The slot count is fixed before the fields are placed by index, 0 to 3 or 0 to 4, so the
        ' count and the optional fifth field both depend on the same blnSupplement.
        pFieldsEdit.FieldCount_2 = 5
      Else
        pFieldsEdit.FieldCount_2 = 4
      End If

      ' Set up the "BasinId" field.
      intErrTracker = 2
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strBasinId
        ' The BasinId column is two characters wide, and every row receives the major basin ID in
        ' it.
        .Length_2 = 2
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(0) = pField

      ' Set up the "SubBasinId" field.
      intErrTracker = 3
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strSubBasinId
        .Length_2 = 10
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(1) = pField

      ' Set up the "LuCode" field.
      intErrTracker = 4
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strLuCode
        .Length_2 = 10
        ' The LuCode type follows the validated source type, so the codes written in
        ' UpdateLandUse, Double or String, match the column.
        If m_blnLandUseFieldIsNumeric = True Then
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        Else
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End If
      End With
      pFieldsEdit.Field_2(2) = pField

      ' Set up the "AreaSF" field.
      intErrTracker = 5
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strAreaSF
        .Length_2 = 12
        ' Scale 0 gives the column no decimal places, matching the whole-number areas written
        ' through a Long.
        .Scale_2 = 0
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
      End With
      pFieldsEdit.Field_2(3) = pField

      ' Include the supplement field, if one exists.
      intErrTracker = 6
      If blnSupplement = True Then
        intErrTracker = 601
        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        With pFieldEdit
          .Name_2 = m_strSupplement
          ' Copies the source field's length, scale and type so that the typed values written in
          ' UpdateLandUse fit.
          .Length_2 = pSuppField.Length
          .Scale_2 = pSuppField.Scale
          .Type_2 = pSuppField.Type
        End With
        pFieldsEdit.Field_2(4) = pField
      End If

      intErrTracker = 7
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupLandUseFields"
      g_CLogMessage.LogMessageNew("Leaving")
      Return pFields

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupLandUseFields"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupLandUseFields"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    End Try

  End Function
#End Region

#Region "Set up the table."
  ' ----------------------------------------------------------------------
  ' Set up the table.
  ' ----------------------------------------------------------------------
  Private Function SetupSoilFields() As ESRI.ArcGIS.Geodatabase.IFields

    ' Builds the fixed four-column field list for TempSoilData: BasinId text of width 2,
    ' SubBasinId text of width 10, SoilCode as Double or text of width 10 according to
    ' m_blnSoilsFieldIsNumeric, and AreaSF as Double of width 12 with scale 0. It logs and returns
    ' Nothing on an exception.
    Dim intErrTracker As Int32
    Dim pField As ESRI.ArcGIS.Geodatabase.IField
    Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
    Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupSoilFields"
      g_CLogMessage.LogMessageNew("Entering")
      pFields = New ESRI.ArcGIS.Geodatabase.Fields
      pFieldsEdit = pFields

      ' Soils never have a supplement, so the count is always 4 and slots 0 to 3 are filled below.
      pFieldsEdit.FieldCount_2 = 4

      ' Set up the "BasinId" field.
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strBasinId
        .Length_2 = 2
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(0) = pField

      ' Set up the "SubBasinId" field.
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strSubBasinId
        .Length_2 = 10
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(1) = pField

      ' Set up the "SoilCode" field.
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strSoilCode
        .Length_2 = 10
        ' The SoilCode type must match what UpdateSoils writes, which is decided by the same flag.
        If m_blnSoilsFieldIsNumeric = True Then
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        Else
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End If
      End With
      pFieldsEdit.Field_2(2) = pField

      ' Set up the "AreaSF" field.
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strAreaSF
        .Length_2 = 12
        .Scale_2 = 0
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
      End With
      pFieldsEdit.Field_2(3) = pField

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupSoilFields"
      g_CLogMessage.LogMessageNew("Leaving")
      Return pFields

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupSoilFields"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupSoilFields"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    End Try

  End Function
#End Region

#Region "Set up the table."
  ' ----------------------------------------------------------------------
  ' Set up the table.
  ' ----------------------------------------------------------------------
  Private Function SetupRainfallFields(ByVal blnSupplement As Boolean, _
                                       ByRef pSuppField As ESRI.ArcGIS.Geodatabase.IField) As ESRI.ArcGIS.Geodatabase.IFields

    ' Builds the TempRainData field list, with the same layout as SetupLandUseFields except that
    ' the code column is RainCode, typed by m_blnRainfallFieldIsNumeric. A Supplement field is
    ' added when the rainfall shapefile has one. It logs and returns Nothing on an exception.
    Dim intErrTracker As Int32
    Dim pField As ESRI.ArcGIS.Geodatabase.IField
    Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
    Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
    Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

    Try

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupRainfallFields"
      g_CLogMessage.LogMessageNew("Entering")
      intErrTracker = 1
      pFields = New ESRI.ArcGIS.Geodatabase.Fields
      pFieldsEdit = pFields

      ' Include the supplement field, if one exists.
      If blnSupplement = True Then
        pFieldsEdit.FieldCount_2 = 5
      Else
        pFieldsEdit.FieldCount_2 = 4
      End If

      ' Set up the "BasinId" field.
      intErrTracker = 2
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strBasinId
        .Length_2 = 2
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(0) = pField

      ' Set up the "SubBasinId" field.
      intErrTracker = 3
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strSubBasinId
        .Length_2 = 10
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
      End With
      pFieldsEdit.Field_2(1) = pField

      ' Set up the "RainCode" field.
      intErrTracker = 4
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strRainCode
        .Length_2 = 10
        ' The RainCode type follows the validated rainfall field, so UpdateRainfall's Double or
        ' String values fit the column.
        If m_blnRainfallFieldIsNumeric = True Then
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        Else
          .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End If
      End With
      pFieldsEdit.Field_2(2) = pField

      ' Set up the "AreaSF" field.
      intErrTracker = 5
      pField = New ESRI.ArcGIS.Geodatabase.Field
      pFieldEdit = pField
      With pFieldEdit
        .Name_2 = m_strAreaSF
        .Length_2 = 12
        .Scale_2 = 0
        .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
      End With
      pFieldsEdit.Field_2(3) = pField

      ' Include the supplement field, if one exists.
      intErrTracker = 6
      If blnSupplement = True Then
        intErrTracker = 601
        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        With pFieldEdit
          .Name_2 = m_strSupplement
          ' The length, scale and type are taken from the rainfall Supplement field, so the
          ' converted values that UpdateRainfall writes fit the column.
          .Length_2 = pSuppField.Length
          .Scale_2 = pSuppField.Scale
          .Type_2 = pSuppField.Type
        End With
        pFieldsEdit.Field_2(4) = pField
      End If

      intErrTracker = 7
      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupRainfallFields"
      g_CLogMessage.LogMessageNew("Leaving")
      Return pFields

    Catch excep As System.Runtime.InteropServices.COMException

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupRainfallFields"
      g_CLogMessage.LogMessageNew("COM exception: " & excep.ErrorCode.ToString _
            & ", " & excep.Message & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    Catch excep As System.Exception

      g_CLogMessage.CallingFunction = "UpdateHydro.modUpdateHydro.SetupRainfallFields"
      g_CLogMessage.LogMessageNew("System exception: " & excep.Message _
            & ": intErrTracker = " & intErrTracker)
      g_blnNoErrors = False
      Return Nothing

    End Try

  End Function
#End Region

  ' To distinguish what kind of input shapefile is considered
  Friend Enum DuplicateType
    ''' <summary>
    ''' Tells SumRemoveDuplicates which module numeric flag decides how the target value is quoted:
    ''' LandUse uses the land use flag, Soils the soils flag, and Rainfall the rainfall flag.
    ''' </summary>
    LandUse = 1
    Soils = 2
    Rainfall = 3
  End Enum
End Module
