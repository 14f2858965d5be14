Namespace C3DDLL
Module General

#Region " Constants "

    Public Const MODVER As String = "10.5" ' This is used to refer to registry settings, file folders, etc.

    ''' <summary>
    ''' With this command, dwData carries one of the IDH_ topic IDs below.
    ''' </summary>
    Public Const HH_HELP_CONTEXT = &HF


    Public ReportsHH_hWnd As Long

    ' Helper ID constants for Civil 3D, from Civil3D Commands.iwc
    Public Const IDH_AECC_REPORTS_CREATE_PI_STATION_REPORT = 5789
    Public Const IDH_AECC_REPORTS_CREATE_INCREMENTAL_STATIONING_REPORT_ALIGNMENTS = 5790
    Public Const IDH_AECC_REPORTS_CREATE_STAKEOUT_ALIGNMENT_REPORT = 5791
    Public Const IDH_AECC_REPORTS_CREATE_PVI_STATION_AND_CURVE_REPORT = 5792
    Public Const IDH_AECC_REPORTS_CREATE_INCREMENTAL_STATIONING_REPORT_PROFILES = 5793
    Public Const IDH_AECC_REPORTS_CREATE_VERTICAL_CURVE_REPORT = 5794
    Public Const IDH_AECC_REPORTS_CREATE_SLOPE_GRADE_REPORT = 5795
    Public Const IDH_AECC_REPORTS_CREATE_SECTION_DESIGN_REPORT = 5796
    Public Const IDH_AECC_REPORTS_CREATE_PARCEL_VOLUMES_REPORT = 5797
    Public Const IDH_AECC_REPORTS_CREATE_PARCEL_MAPCHECK_REPORT = 5798
    Public Const IDH_AECC_REPORTS_CREATE_STATION_OFFSET_TO_POINTS_REPORT = 5799
    Public Const IDH_AECC_REPORTS_CREATE_HEC_RAS_REPORT = 5800


#End Region


#Region " Declarations "

    Declare Function ReportsHtmlHelp Lib "hhctrl.ocx" _
          Alias "HtmlHelpA" _
          (ByVal hwndCaller As Long, _
           ByVal pszFile As String, _
           ByVal uCommand As Long, ByVal dwData As Long) _
           As Long


    Private Declare Function ShellExecute Lib "shell32.dll" _
    Alias "ShellExecuteA" _
    (ByVal hwnd As Long, ByVal lpOperation As String, _
    ByVal lpFile As String, ByVal lpParameters As String, _
    ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long

#End Region


#Region " Functions "

    Public Function getAeccDb() As Autodesk.AECC.Interop.Land.AeccDatabase
        Dim oAeccDoc As Autodesk.AECC.Interop.UiLand.AeccDocument
        Dim oAcadApp As Autodesk.AutoCAD.Interop.AcadApplication = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
        Dim oAeccApp As Autodesk.AECC.Interop.UiLand.AeccApplication = oAcadApp.GetInterfaceObject("AeccXUiLand.AeccApplication." & MODVER)
        oAeccDoc = oAeccApp.ActiveDocument
        Return oAeccDoc.Application.ActiveDocument.Database
    End Function

    Function getReportsHelpFile() As String

        'use orginal help file
        Dim HelpFileName As String

        'doc not connected
        HelpFileName = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication().Path & "\Help\" & "Civil3D2009.chm"

        ' Open the help file in topic Main Navigation Topic:
        Process.Start(HelpFileName)
        Return HelpFileName
    End Function


    ''' <summary>
    '''   Determines the raw station of a station value (strips off text)
    ''' </summary>
    ''' <param name="equaStation">equation station to be converted</param>
    ''' <returns>Double: raw station</returns>
    Public Function GetRawStation(ByVal equaStation As String) As Double
        'purpose    : get basic station from a stribng
        'notes      : the equation station is in the format 0+00.000
        'assumes    : ** string is a valid station **
        'inputs     : equaStation to be converted
        'outputs    : station
        GetRawStation = Val(Replace(equaStation, "+", "", 1, 1))
    End Function

    ''' <summary>
    ''' Get the unit to display in the report
    ''' </summary>
    ''' <returns>String: the unit or the empty string</returns>
    Public Function GetUnitStr() As String
        Dim uomDist As Autodesk.AECC.Interop.Land.AeccCoordinateUnitType

        ' This needs g_oAeccDb to be set before it is called.
        uomDist = DLLC3DDLLCommands.g_oAeccDb.Settings.DrawingSettings.AmbientSettings.DistanceSettings.Unit.Value

        If uomDist = Autodesk.AECC.Interop.Land.AeccCoordinateUnitType.aeccCoordinateUnitUSFoot Then
            GetUnitStr = "Feet"
        ElseIf uomDist = Autodesk.AECC.Interop.Land.AeccCoordinateUnitType.aeccCoordinateUnitMeter Then
            GetUnitStr = "Meters"
        Else
            ' Any unit other than US feet or meters gets no label.
            GetUnitStr = ""
        End If
    End Function

    ''' <summary>
    ''' Arrays are reference types, so the sort reorders the caller's array in place even though it
    ''' is passed ByVal. Elements are compared late-bound with &lt; and &gt;, so they must be
    ''' mutually comparable.
    ''' </summary>
    Sub QuickSort(ByVal varArray As Object, _
        Optional ByVal iLeft As Integer = -2, _
        Optional ByVal iRight As Integer = -2)

        Dim varMid As Object
        Dim iLow As Integer
        Dim iHigh As Integer
        Dim iMid As Integer

        ' -2 means the bound was not passed. A real bound of -2 would be replaced too.
        If iLeft = -2 Then iLeft = LBound(varArray)
        If iRight = -2 Then iRight = UBound(varArray)

        'Sort if both pointers have not met.
        If iLeft < iRight Then

            'This gets the middle of the array
            iMid = (iLeft + iRight) \ 2

            'This array element is used as a pivot point. All elements with
            'smaller values will be to the left of this element by the end
            'of the first pass through the array, while all larger values
            'will be to the right.
            varMid = varArray(iMid)

            iLow = iLeft
            iHigh = iRight

            'This first pass through the array will rearrange the values and
            'give our low and high pointers their final values.
            Do
                ' The scans cannot run past the range: the pivot value, or an element just
                ' swapped, stops each one.
                Do While varArray(iLow) < varMid
                    iLow = iLow + 1
                Loop
                Do While varArray(iHigh) > varMid
                    iHigh = iHigh - 1
                Loop

                'If the left pointer has not crossed the right, swap elements.
                If iLow <= iHigh Then
                    ' Elements equal to the pivot are swapped as well, which keeps the two parts
                    ' balanced when many values repeat.
                    SwapElements(varArray, iLow, iHigh)
                    iLow = iLow + 1
                    iHigh = iHigh - 1
                End If
            Loop While iLow <= iHigh

            'Recurse through the sub-arrays as needed.
            If iHigh <= iMid Then
                QuickSort(varArray, iLeft, iHigh)
                QuickSort(varArray, iLow, iRight)
            Else
                QuickSort(varArray, iLow, iRight)
                QuickSort(varArray, iLeft, iHigh)
            End If
        End If
    End Sub

    'This sub swaps two array elements.
    Sub SwapElements(varItems As Object, ByVal iItem1 As Integer, ByVal iItem2 As Integer)
        Dim varTemp As Object

        varTemp = varItems(iItem2)
        varItems(iItem2) = varItems(iItem1)
        varItems(iItem1) = varTemp

    End Sub

    Public Sub OpenFileByDefaultBrowser(ByVal fileName As String)
        ' Opens the report workbook (.xls) in a new Excel instance
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlBook As Microsoft.Office.Interop.Excel.Workbook
        ' This starts a new Excel instance rather than using the default browser.
        xlApp = New Microsoft.Office.Interop.Excel.Application
        ' Excel stays visible and the workbook is left open for the user, so nothing here closes
        ' or releases them.
        xlApp.Visible = True
        xlBook = xlApp.Workbooks.Open(fileName)

    End Sub

#End Region

End Module
End Namespace
