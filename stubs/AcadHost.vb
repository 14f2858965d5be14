' The Civil 3D stand-in's start (acad.exe): loads a drawing file and the plug-in, initializes it and
' runs one command, as Civil 3D does when the user types it. It also leaves on this machine what a
' Civil 3D install leaves on Windows and the plug-in reads.
Imports System.Reflection
Imports Microsoft.Win32

Public Module AcadHost
    Const ProductKey As String = "SOFTWARE\Autodesk\AutoCAD\R17.2\ACAD-7000:409"

    ''' <summary>acad.exe drawing-file COMMAND, or acad.exe subassembly.dll Namespace.Class</summary>
    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: acad.exe <drawing file> <COMMAND> | acad.exe <subassembly dll> <class>")
            Return 2
        End If
        If args(0).EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then Return RunSubassembly(args(0), args(1))
        Return Run(args(0), args(1))
    End Function

    ''' <summary>Loads a subassembly assembly and calls its class as a corridor does when it builds.</summary>
    Public Function RunSubassembly(ByVal assemblyFile As String, ByVal className As String) As Integer
        Dim t As Type = Assembly.LoadFrom(assemblyFile).GetType(className, True)
        Dim subassembly As Object = Activator.CreateInstance(t, True)
        For Each name As String In {"GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw"}
            t.GetMethod(name).Invoke(subassembly, Nothing)
        Next
        Return 0
    End Function

    ''' <summary>Loads the drawing and the plug-in, runs the command and saves what it drew.</summary>
    Public Function Run(ByVal drawing As String, ByVal command As String) As Integer
        PrepareInstall()
        DrawingFile.Load(drawing)
        Dim plugin As Assembly = Assembly.LoadFrom(IO.Path.Combine(HostFolder, "C3DDLL.dll"))
        For Each t As Type In plugin.GetTypes()
            If GetType(Autodesk.AutoCAD.Runtime.IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                CType(Activator.CreateInstance(t), Autodesk.AutoCAD.Runtime.IExtensionApplication).Initialize()
            End If
        Next
        For Each t As Type In plugin.GetTypes()
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
                Dim cmd = m.GetCustomAttribute(Of Autodesk.AutoCAD.Runtime.CommandMethodAttribute)()
                If cmd IsNot Nothing AndAlso String.Equals(cmd.GlobalName, command, StringComparison.OrdinalIgnoreCase) Then
                    m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(t)), Nothing)
                    Autodesk.AutoCAD.Interop.AcadDocument.Active.CommandEnded()
                    Return 0
                End If
            Next
        Next
        Console.Error.WriteLine("Unknown command: " & command)
        Return 1
    End Function

    ''' <summary>Folder of acad.exe: Civil 3D's install folder.</summary>
    Public ReadOnly Property HostFolder As String
        Get
            Return IO.Path.GetDirectoryName(GetType(AcadHost).Assembly.Location)
        End Get
    End Property

    ''' <summary>
    ''' Writes the registry values Windows and the Civil 3D install hold, where absent: the regional
    ''' separators where absent, and the all-users folder of this install (with the toolbox file and the help file under it).
    ''' </summary>
    Public Sub PrepareInstall()
        Using intl = Registry.CurrentUser.CreateSubKey("Control Panel\International")
            If intl.GetValue("sDecimal") Is Nothing Then intl.SetValue("sDecimal", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
            If intl.GetValue("sThousand") Is Nothing Then intl.SetValue("sThousand", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
        End Using
        Dim allUsers As String = IO.Path.Combine(HostFolder, "AllUsers") & IO.Path.DirectorySeparatorChar
        Using product = Registry.LocalMachine.CreateSubKey(ProductKey)
            product.SetValue("AllUsersRootFolder", allUsers.Replace("/", "\"))
        End Using
        Dim toolbox As String = IO.Path.Combine(allUsers, "enu", "Data", "ToolBox")
        IO.Directory.CreateDirectory(toolbox)
        If Not IO.File.Exists(IO.Path.Combine(toolbox, "ToolBoxCfg.xml")) Then
            IO.File.WriteAllText(IO.Path.Combine(toolbox, "ToolBoxCfg.xml"), "<ToolBox><RootCategory name=""Civil 3D""/></ToolBox>")
        End If
        IO.Directory.CreateDirectory(IO.Path.Combine(HostFolder, "Help"))
        Dim help As String = IO.Path.Combine(HostFolder, "Help", "Civil3D2009.chm")
        ' Opening the placeholder runs it, as Windows opens a .chm in its viewer: it shows nothing.
        If Not IO.File.Exists(help) Then
            IO.File.WriteAllText(help, "#!/bin/sh" & vbLf & "# Civil 3D help file (placeholder of the stand-in)" & vbLf)
            System.Diagnostics.Process.Start("chmod", "+x """ & help & """").WaitForExit()
        End If
    End Sub
End Module
