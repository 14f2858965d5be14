' Registers AutoCAD commands that each prepare Civil 3D COM handles and then open a modal report
' form. Each command first calls InitCivil3D. It reads the user's number separators from the
' Windows registry and fills shared application, document and database fields that the forms can
' reach. The two service-note commands also fetch the roadway document before opening their form.
' criaMenu manages a "Relatorios" category in the Civil 3D toolbox XML file: it always runs
' RemoveMenu first, so this assembly's tool entries are cleared and then rebuilt. Both find the
' install folder through RegValue.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AECC.Interop.Roadway
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AutoCAD.EditorInput
Imports System.Runtime.InteropServices
Imports Scripting
Imports Autodesk.AECC.Interop.UiLand
Imports Autodesk.AECC.Interop.UiRoadway
Imports System.Xml
Imports System.Windows.Forms
Namespace C3DDLL



''' <summary>
''' Holds only Shared members, so the COM handles and separator settings below are process-wide and
''' are overwritten by every command run.
''' </summary>
Public Class DLLC3DDLLCommands
    ' Get instances of interface objects


    Public Shared g_oCivilApp As Autodesk.AECC.Interop.UiLand.AeccApplication
    ''' <summary>
    ''' These handles stay Nothing until InitCivil3D succeeds and are replaced on each later
    ''' command.
    ''' </summary>
    Public Shared g_oAeccDoc As Autodesk.AECC.Interop.UiLand.AeccDocument
    Public Shared g_oAeccDb As Autodesk.AECC.Interop.Land.AeccDatabase
    Public Shared g_oCivilRoadwayApp As Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication
    ''' <summary>
    ''' Set only by the two service-note commands, so it keeps the value from the last of those runs
    ''' while other forms are open.
    ''' </summary>
    Public Shared g_oRoadwayDocument As Autodesk.AECC.Interop.UiRoadway.AeccRoadwayDocument

    Const sAppName As String = "AeccXUiLand.AeccApplication.6.0"
    ''' <summary>
    ''' COM ProgID that the service-note commands pass to GetInterfaceObject to reach the roadway
    ''' application.
    ''' </summary>
    Const sRoadwayAppName As String = "AeccXUiRoadway.AeccRoadwayApplication.6.0"
    Private Shared mRoadApp As Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication = _
            New AeccRoadwayApplicationClass
    Public Shared oApp As Autodesk.AutoCAD.Interop.AcadApplication
    ''' <summary>
    ''' rplPara and sThousand are overwritten from the Windows regional settings by InitCivil3D,
    ''' while rplDe is always reset to ".".
    ''' </summary>
    Public Shared rplDe As String = "."
    Public Shared rplPara As String = ","
    Public Shared sThousand As String = "."
    Public Shared Licenca As String = "FFINFORMATICA"
    ''' <summary>
    ''' Read once, from the current thread's culture, when the class is first used; InitCivil3D does
    ''' not refresh it.
    ''' </summary>
    Public Shared Ponto As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ''' <summary>
    ''' Never changed in this code, so RemoveMenu always shows its success message.
    ''' </summary>
    Private Shared exibeMsg As Boolean = True
    ''' <summary>
    ''' Returns the value converted to a string, or Nothing when the key or value is missing.
    ''' ErrInfo is written only when an exception occurs, so callers pass an empty string and test
    ''' it afterwards. A Hive not listed below leaves oHive as Nothing, and the resulting exception
    ''' ends up in ErrInfo.
    ''' </summary>
    Private Shared Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                  ByVal Key As String,
                                  ByVal ValueName As String,
                                  Optional ByRef ErrInfo As String = "") As String
        ' *****************************************************************
        ' This function will retrieve information from the Registry
        ' *****************************************************************

        Dim oHive As Microsoft.Win32.RegistryKey
        Dim oKey As Microsoft.Win32.RegistryKey
        Dim sTemp As String

        Try
            Select Case Hive
                Case Microsoft.Win32.RegistryHive.ClassesRoot
                    oHive = Microsoft.Win32.Registry.ClassesRoot
                Case Microsoft.Win32.RegistryHive.CurrentConfig
                    oHive = Microsoft.Win32.Registry.CurrentConfig
                Case Microsoft.Win32.RegistryHive.CurrentUser
                    oHive = Microsoft.Win32.Registry.CurrentUser
                Case Microsoft.Win32.RegistryHive.DynData
                    oHive = Microsoft.Win32.Registry.DynData
                Case Microsoft.Win32.RegistryHive.LocalMachine
                    oHive = Microsoft.Win32.Registry.LocalMachine
                Case Microsoft.Win32.RegistryHive.PerformanceData
                    oHive = Microsoft.Win32.Registry.PerformanceData
                Case Microsoft.Win32.RegistryHive.Users
                    oHive = Microsoft.Win32.Registry.Users
            End Select

            'Retrieve requested key
            oKey = oHive.OpenSubKey(Key)

            'If key not found return empty value
            If Not oKey Is Nothing Then
                ' A missing value name yields Nothing, which is then what the function returns.
                sTemp = oKey.GetValue(ValueName)
                oKey.Close()
            End If

        Catch exErr As System.Exception
            ErrInfo = exErr.Message
        End Try

        'Return function value
        RegValue = sTemp

    End Function
    ''' <summary>
    ''' One toolbox entry; criaMenu copies each field into a same-named attribute on a Tool element.
    ''' </summary>
    Public Structure MenuNode
        Public name As String
        Public helpfile As String
        Public helptopic As String
        Public tooltip As String
        Public macroname As String
        Public description As String
    End Structure
    ''' <summary>
    ''' Rebuilds the toolbox category. RemoveMenu first strips this assembly's tools and any
    ''' now-empty Relatorios category. Then, if no Relatorios category remains, a new one with seven
    ''' tools is appended and the file is saved. A non-empty message from RemoveMenu is shown and
    ''' stops the install.
    ''' </summary>
    Public Shared Sub criaMenu()

        Dim RemoveMenuTxt As String
        Dim ArqToolbar As String

        Try
            RemoveMenuTxt = RemoveMenu()

            If RemoveMenuTxt <> "" Then
                MsgBox(RemoveMenuTxt)
                Exit Sub
            End If

            ' Full path of this assembly; it is written as executefile on every tool, and
            ' RemoveMenu later matches tools on that attribute.
            Dim Arq As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            Dim ErrInfo As String = ""
            Dim Path As String = RegValue(Microsoft.Win32.RegistryHive.LocalMachine, _
                                 "SOFTWARE\Autodesk\AutoCAD\R17.2\ACAD-7000:409", _
                                 "AllUsersRootFolder", ErrInfo)
            ' Only an exception inside RegValue sets ErrInfo. A missing registry value still
            ' passes this check, with Path as Nothing.
            If ErrInfo = "" Then

            Else
                MsgBox("Erro na leitura das variaveis de registro")
                Exit Sub
            End If

            ArqToolbar = Path & "\enu\Data\ToolBox\ToolBoxCfg.xml"
            Dim Doc As XmlDocument = New XmlDocument()
            Doc.Load(ArqToolbar)

            Dim NodeVerifica As XmlNodeList = _
               Doc.SelectNodes("ToolBox/RootCategory/Category[@name='Relatorios']")

            ' A Relatorios category that survived RemoveMenu still has children, for example tools
            ' pointing at another file, so nothing is added and a duplicate category is avoided.
            If NodeVerifica.Count = 0 Then
            Else
                Exit Sub
            End If

            'Criando menu Global
            Dim Menu As XmlElement = Doc.CreateElement("Category")
            Menu.SetAttribute("name", "Relatorios")
            Menu.SetAttribute("helpfile", "")
            Menu.SetAttribute("helptopic", "")
            Menu.SetAttribute("tooltip", "Relatorios Customizados pela CALTAVIA Informática")
            Menu.SetAttribute("description", "Relatorios Customizados pela CALTAVIA Informática")
            Menu.SetAttribute("readonly", "false")

            Dim List As XmlNodeList = Doc.SelectNodes("ToolBox/RootCategory")
            ' When several RootCategory elements exist, the new category goes under the last one.
            Dim Parent As XmlElement = List.Item(List.Count - 1)
            Parent.AppendChild(Menu)

            ' An upper bound of 6 gives seven entries, matching the 0 To 6 loop below. Each
            ' macroname is the name of one of the command methods in this class.
            Dim Array(6) As MenuNode
            Array(0).name = "Curvas Horizontais - Coordenadas"
            Array(0).helpfile = ""
            Array(0).helptopic = ""
            Array(0).tooltip = "Curvas Horizontais - Coordenadas"
            Array(0).macroname = "executarAlinhamentoHorizontal"
            Array(0).description = "Tabela de Coordenadas e Estacas"

            Array(1).name = "Curvas Horizontais - Dados"
            Array(1).helpfile = ""
            Array(1).helptopic = ""
            Array(1).tooltip = "Curvas Horizontais - Dados"
            Array(1).macroname = "executarAlinhamentoHorizontalCompl"
            Array(1).description = "Tabela de elementos Planimetricos-25.05.09"

            Array(2).name = "Horizontal por Estaca"
            Array(2).helpfile = ""
            Array(2).helptopic = ""
            Array(2).tooltip = "Horizontal por Estaca"
            Array(2).macroname = "executarhorizontalestaca"
            Array(2).description = "Tabela de locação Planimétrica"

            Array(3).name = "Alinhamento Vertical"
            Array(3).helpfile = ""
            Array(3).helptopic = ""
            Array(3).tooltip = "Alinhamento Vertical"
            Array(3).macroname = "executarAlinhamentoVertical"
            Array(3).description = "Elementos geométricos de Altimetria"

            Array(4).name = "Vertical por Estaca"
            Array(4).helpfile = ""
            Array(4).helptopic = ""
            Array(4).tooltip = "Vertical por Estaca"
            Array(4).macroname = "executarVerticalEstaca"
            Array(4).description = "Nivelamento Altimétrico"


            Array(5).name = "Nota de Serviço"
            Array(5).helpfile = ""
            Array(5).helptopic = ""
            Array(5).tooltip = "Nota de Serviço"
            Array(5).macroname = "executarNS"
            Array(5).description = "Nota de Serviço"

            Array(6).name = "Nota de Serviço-Tabela"
            Array(6).helpfile = ""
            Array(6).helptopic = ""
            Array(6).tooltip = "Nota de Serviço-Tabela"
            Array(6).macroname = "executarNSCanal"
            Array(6).description = "Nota de Serviço-Tabela"

            Dim i As Integer = 0

            For i = 0 To 6

                Dim Tool As XmlElement = Doc.CreateElement("Tool")
                Tool.SetAttribute("name", Array(i).name)
                Tool.SetAttribute("helpfile", Array(i).helpfile)
                Tool.SetAttribute("helptopic", Array(i).helptopic)
                Tool.SetAttribute("tooltip", Array(i).tooltip)
                Tool.SetAttribute("macroname", Array(i).macroname)
                Tool.SetAttribute("description", Array(i).description)
                ' These two attributes pair with macroname. The same assembly path is written on
                ' all seven tools.
                Tool.SetAttribute("executefile", Arq)
                Tool.SetAttribute("executetype", ".NET")
                Tool.SetAttribute("readonly", "false")
                Menu.AppendChild(Tool)

            Next

            Doc.Save(ArqToolbar)
            MsgBox("Menu Relatorios adicionado com sucesso. Reinicie o aplicativo")

        Catch ex As System.Exception
            ' Any failure, including a missing or unreadable XML file, is only shown in a message
            ' box. The file is saved only if every step before Save succeeded.
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns an empty string on success or the exception message on failure. The registry-error
    ''' branch exits without assigning a result, so the function returns Nothing there.
    ''' </summary>
    Private Shared Function RemoveMenu() As String
        Try
            Dim Arq As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            Dim ErrInfo As String = ""
            Dim Path As String = RegValue(Microsoft.Win32.RegistryHive.LocalMachine, _
                                 "SOFTWARE\Autodesk\AutoCAD\R17.2\ACAD-7000:409", _
                                 "AllUsersRootFolder", ErrInfo)
            If ErrInfo = "" Then

            Else
                MsgBox("Erro na leitura das variaveis de registro")
                Exit Function
            End If

            Dim codigo As Integer = 0
            Dim ArqToolbar As String
            ArqToolbar = Path & "enu\Data\ToolBox\ToolBoxCfg.xml"
            Dim Doc As XmlDocument = New XmlDocument()
            Doc.Load(ArqToolbar)

            ' Tools are matched by executefile. The path is the running assembly's location with
            ' the executable name swapped for the DLL name, so the query also finds this DLL's
            ' tools when the code runs from the menu executable.
            Dim NodeVerifica As XmlNodeList = _
                Doc.SelectNodes("ToolBox/RootCategory/Category/Tool[@executefile='" & Arq.Replace("C3DMENU.EXE", "C3DDLL.DLL") & "']")

            If NodeVerifica.Count > 0 Then
                ' Every matched tool is removed through the first match's parent, so this step
                ' expects all of them to sit in one category.
                Dim Parent As XmlNode = NodeVerifica(0).ParentNode

                ' Walks from the last match to the first.
                For codigo = NodeVerifica.Count - 1 To 0 Step -1
                    Parent.RemoveChild(NodeVerifica(codigo))
                Next

            End If

            ' Only empty Relatorios categories are dropped. A category still holding other tools
            ' survives and later makes criaMenu skip adding a second one.
            Dim NodeVerifica1 As XmlNodeList = _
                Doc.SelectNodes("ToolBox/RootCategory/Category[@name='Relatorios']")

            If NodeVerifica1.Count > 0 Then

                For codigo = NodeVerifica1.Count - 1 To 0 Step -1

                    If NodeVerifica1(codigo).ChildNodes.Count = 0 Then
                        NodeVerifica1.Item(codigo).ParentNode.RemoveChild(NodeVerifica1(codigo))
                    End If

                Next

            End If

            ' The file is saved even when nothing matched.
            Doc.Save(ArqToolbar)
            If exibeMsg = True Then MsgBox("Menu Relatorios removido com sucesso.")
            RemoveMenu = ""
        Catch ex As System.Exception
            RemoveMenu = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the Civil 3D application object was created and its active document
    ''' and database were stored in the shared handles. Any exception returns False.
    ''' </summary>
    Private Shared Function InitCivil3D() As Boolean

        Dim ErrInfo As String = ""

        Try

            ' Both reads share ErrInfo, which RegValue writes only on failure, so an error in
            ' either read is still visible at the check below.
            sThousand = RegValue(Microsoft.Win32.RegistryHive.CurrentUser, _
                                        "Control Panel\International", _
                                        "sThousand", ErrInfo)

            rplPara = RegValue(Microsoft.Win32.RegistryHive.CurrentUser, _
                                         "Control Panel\International", _
                                         "sDecimal", ErrInfo)
            ' On success, rplPara keeps the regional decimal symbol (for instance "," under a
            ' comma-decimal setting) and sThousand keeps the regional grouping symbol.
            If ErrInfo = "" Then
                rplDe = "."
            Else
                ' On failure the separators fall back to "." and ",". Exit Function then returns
                ' False, the Boolean default, so the calling command also shows its own error box.
                rplDe = "."
                rplPara = ","
                MsgBox("Erro ao inicializar variaveis")
                Exit Function
            End If



            ' The AutoCAD COM application object; the service-note commands call
            ' GetInterfaceObject on it.
            oApp = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication


            g_oCivilApp = New Autodesk.AECC.Interop.UiLand.AeccApplication

            If g_oCivilApp Is Nothing Then
                MsgBox("Error creating AeccXUiLand.AeccApplication.10.5, exit.")
                Return False
            End If

            ' The document and database are taken from the drawing that is active when the command
            ' runs, so a form sees the current drawing rather than one from an earlier call.
            g_oAeccDoc = g_oCivilApp.ActiveDocument

            g_oAeccDb = g_oCivilApp.ActiveDocument.Database

            Return True

        Catch exErr As System.Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Each command follows the same pattern. It initialises the shared Civil 3D handles, then
    ''' opens its form through ShowModalDialog, which does not return until the form closes. If
    ''' initialisation fails, only an error box is shown.
    ''' </summary>
    <CommandMethod("HORIZONTAL")> _
    Public Shared Sub executarAlinhamentoHorizontal()

        If InitCivil3D() Then

            Dim frmDLL As New frmAlinhamentoHorizontal
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("HORIZONTALCOMPLEMENTAR")> _
    Public Shared Sub executarAlinhamentoHorizontalCompl()

        If InitCivil3D() Then

            Dim frmDLL As New frmAlinhamentoHorizontalComplementar
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("HORIZONTALPORESTACA")> _
    Public Shared Sub executarhorizontalestaca()
        If InitCivil3D() Then

            Dim frmDLL As New frmHorizontalporEstaca
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("VERTICAL")> _
    Public Shared Sub executarAlinhamentoVertical()

        If InitCivil3D() Then

            Dim frmDLL As New frmAlinhamentoVertical
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("VERTICALPORESTACA")> _
    Public Shared Sub executarVerticalEstaca()

        If InitCivil3D() Then

            Dim frmDLL As New frmVerticalporEstaca
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("NOTADESERVICOCANAL")> _
    Public Shared Sub executarNSCanal()

        If InitCivil3D() Then

            ' Fetched after InitCivil3D because it needs oApp, which InitCivil3D sets.
            g_oRoadwayDocument = oApp.GetInterfaceObject(sRoadwayAppName).ActiveDocument
            ' Same form as NOTADESERVICO, but modoLayout is left at its default.
            Dim frmDLL As New frmNotaDeServico
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
    <CommandMethod("NOTADESERVICO")> _
    Public Shared Sub executarNS()

        If InitCivil3D() Then

            g_oRoadwayDocument = oApp.GetInterfaceObject(sRoadwayAppName).ActiveDocument
            Dim frmDLL As New frmNotaDeServico
            ' Must be set before ShowModalDialog, which blocks until the form is closed.
            frmDLL.modoLayout = True
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmDLL)
            Exit Sub

        Else
            MsgBox("Erro ao iniciar DLL")
            Exit Sub
        End If
    End Sub
 
 End Class
End Namespace
