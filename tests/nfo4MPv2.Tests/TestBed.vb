Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Runs the built program as a user does: a copy of src/bin/Debug in its own temp folder, started
''' with mono under xvfb-run in the German culture, with the stand-in web services as http proxy.
''' </summary>
Public Class TestBed
    Public Shared ReadOnly Root As String = FindRoot()
    Private Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("STUB_PORT"), "18080")
    Private Shared ReadOnly StartLock As New Object
    Private Shared Started As Boolean

    Public ReadOnly Dir As String
    Public ReadOnly App As String
    Public ReadOnly Media As String

    Public Sub New(Optional tagging As Boolean = False)
        StartServices()
        Dir = NewFolder()
        App = Path.Combine(Dir, "app")
        Media = Path.Combine(Dir, "media")
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(Media)
        For Each f As String In Directory.GetFiles(Path.Combine(Root, "src", "bin", "Debug"))
            File.Copy(f, Path.Combine(App, Path.GetFileName(f)))
        Next
        Run()
        If tagging Then SetIni("MKVToolNix_Path", Path.Combine(Root, "stubs", "mkvtoolnix"))
    End Sub

    ''' <summary>A new empty folder under the system temp folder.</summary>
    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nfo4MPv2-test-" & Guid.NewGuid.ToString("N").Substring(0, 8))).FullName
    End Function

    Public ReadOnly Property IniFile As String
        Get
            Return Path.Combine(App, "nfo4MPv2.ini")
        End Get
    End Property

    Private Shared Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "src", "nfo4MPv2.vbproj"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return d
    End Function

    Private Shared Sub StartServices()
        SyncLock StartLock
            If Started Then Return
            Dim output As String = Tool("bash", Path.Combine(Root, "stubs", "webservices", "start.sh"))
            Assert.Contains("stand-in web services on", output)
            Started = True
        End SyncLock
    End Sub

    ''' <summary>Runs a command to its end and returns what it printed.</summary>
    Public Shared Function Tool(command As String, ParamArray args() As String) As String
        Return Start(command, args, Nothing, Nothing)
    End Function

    Private Shared Function Start(command As String, args() As String, dir As String, env As Dictionary(Of String, String)) As String
        Dim psi As New ProcessStartInfo(command, String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = Encoding.UTF8
        If dir IsNot Nothing Then psi.WorkingDirectory = dir
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Using p As Process = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out & err.Result
        End Using
    End Function

    ''' <summary>Starts the program with these arguments from the bed's folder.</summary>
    Public Function Run(ParamArray args() As String) As String
        Dim env As New Dictionary(Of String, String) From {{"LANG", "de_DE.UTF-8"}, {"http_proxy", "http://127.0.0.1:" & Port}}
        Return Start("xvfb-run", {"-a", "mono", Path.Combine(App, "nfo4MPv2.exe")}.Concat(args).ToArray, Dir, env)
    End Function

    Public Function Scan(type As String, ParamArray more() As String) As String
        Return Run({"--Type:" & type, "--Folder:" & Media}.Concat(more).ToArray)
    End Function

    Public Function GetIni(key As String) As String
        Return Regex.Match(File.ReadAllText(IniFile), "(?m)^" & key & "=([^\r\n]*)").Groups(1).Value
    End Function

    Public Sub SetIni(key As String, value As String)
        File.WriteAllText(IniFile, Regex.Replace(File.ReadAllText(IniFile), "(?m)^" & key & "=[^\r\n]*", key & "=" & value.Replace("$", "$$")))
    End Sub

    ''' <summary>
    ''' A Matroska file from a second of silence tagged with the language and a subtitle whose last
    ''' cue ends at the given duration, so that MediaInfo reads both.
    ''' </summary>
    Public Function MakeMkv(relative As String, Optional duration As String = "01:59:55", Optional language As String = "ger") As String
        Dim target As String = Path.Combine(Media, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        Dim wav As String = Path.Combine(Dir, "silence.wav")
        If Not File.Exists(wav) Then
            Using w As New BinaryWriter(File.Create(wav))
                w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + 16000) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
                w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
                w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(16000) : w.Write(New Byte(15999) {})
            End Using
        End If
        Dim srt As String = Path.Combine(Dir, duration.Replace(":", "") & ".srt")
        File.WriteAllText(srt, "1" & vbLf & "00:00:01,000 --> 00:00:02,000" & vbLf & "Hallo" & vbLf & vbLf &
                          "2" & vbLf & "00:00:03,000 --> " & duration & ",000" & vbLf & "Ende" & vbLf)
        Tool("mkvmerge", "-q", "-o", target, "--language", "0:" & language, wav, srt)
        Return target
    End Function

    ''' <summary>Each file below the scanned folder, relative to it and with "/".</summary>
    Public Function Files() As String()
        Return Directory.GetFiles(Media, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(Media.Length + 1)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray
    End Function

    Public Function Read(relative As String) As String
        Return File.ReadAllText(Path.Combine(Media, relative))
    End Function

    Public Shared Function ImageSize(file As String) As Drawing.Size
        Using img As Drawing.Image = Drawing.Image.FromFile(file)
            Return img.Size
        End Using
    End Function
End Class

''' <summary>
''' The program's own members, called in this process through reflection. The program keeps its
''' state in modules, so the classes whose tests call them share the collection "Program state".
''' </summary>
Public Module Prog
    Public ReadOnly Asm As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nfo4MPv2.exe"))

    Public Function [Call](moduleName As String, method As String, ParamArray args() As Object) As Object
        Dim m As MethodInfo = Asm.GetType("nfo4MPv2." & moduleName).GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(x) x.Name = method AndAlso x.GetParameters.Length = args.Length)
        Try
            Return m.Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Sets fields of MMain.Einst, the settings the program reads from its INI file.</summary>
    Public Sub Settings(ParamArray pairs() As Object)
        Dim einst As Object = Asm.GetType("nfo4MPv2.MMain").GetField("Einst").GetValue(Nothing)
        SetFields(einst, pairs)
    End Sub

    ''' <summary>Sets fields of MMain.SCli, the command line as the program read it.</summary>
    Public Sub CommandLine(ParamArray pairs() As Object)
        Dim field As FieldInfo = Asm.GetType("nfo4MPv2.MMain").GetField("SCli")
        ' Held as ValueType, since Visual Basic copies a boxed structure held as Object.
        Dim cli As ValueType = CType(field.GetValue(Nothing), ValueType)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            cli.GetType.GetField(CStr(pairs(i))).SetValue(cli, pairs(i + 1))
        Next
        field.SetValue(Nothing, cli)
    End Sub

    ''' <summary>A new instance of one of the program's classes, with fields given as name, value.</summary>
    Public Function NewObject(typeName As String, ParamArray pairs() As Object) As Object
        Return SetFields(Activator.CreateInstance(Asm.GetType("nfo4MPv2." & typeName), True), pairs)
    End Function

    Public Function SetFields(target As Object, pairs() As Object) As Object
        For i As Integer = 0 To pairs.Length - 1 Step 2
            target.GetType.GetField(CStr(pairs(i))).SetValue(target, pairs(i + 1))
        Next
        Return target
    End Function

    Public Function GetField(target As Object, name As String) As Object
        Return target.GetType.GetField(name).GetValue(target)
    End Function
End Module
