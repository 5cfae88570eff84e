Imports System.IO
Imports System.Reflection
Imports Xunit

' The tests change the working folder and Console.Out, which are shared by the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Fusion

''' <summary>
''' Lib3.dll, Lib2.dll, Lib.dll and App.exe, assembled from IL text by stubs/ilasm.exe in a folder
''' of their own. App prints what Lib's Greeter.Hello returns, which Lib takes from Lib2. Lib and Lib2
''' both reference Lib3, which holds no code.
''' </summary>
Public Class FixtureAssemblies
    ''' <summary>
    ''' One folder per fixture instance. xUnit shares the fixture across all FusionRunTests, so the
    ''' four assemblies are built once for that class. RunFusion passes this folder to mono as
    ''' MONO_PATH so that App's references can be resolved from here.
    ''' </summary>
    Public ReadOnly Dir As String = NewFolder()
    ''' <summary>
    ''' Shared so that the static Run can put the stubs folder on PATH without needing a fixture
    ''' instance.
    ''' </summary>
    Public Shared ReadOnly Stubs As String = FindStubs()

    Public Sub New()
        ' Every IL file starts with this line, so each one declares mscorlib as an extern exactly
        ' once.
        Const Corlib As String = ".assembly extern mscorlib { .publickeytoken = (B7 7A 5C 56 19 34 E0 89) .ver 4:0:0:0 }" & vbLf
        ' Used only by Lib2 and Lib. App never references Lib3 directly; it can reach Lib3 only
        ' through Lib and Lib2.
        Const Lib3 As String = ".assembly extern Lib3 { .ver 1:0:0:0 }" & vbLf
        ' Lib3 is a bare manifest with no types, so it only ever shows up in the merge as an
        ' extern declaration.
        File.WriteAllText(Path.Combine(Dir, "Lib3.il"), Corlib & ".assembly Lib3 { .ver 1:0:0:0 }")
        File.WriteAllText(Path.Combine(Dir, "Lib2.il"), Corlib & Lib3 & ".assembly Lib2 { .ver 1:0:0:0 }" & vbLf &
            ".namespace Lib2 { .class public Text extends [mscorlib]System.Object {" & vbLf &
            ".method public static string Get() { ldstr ""hello from lib"" ret } } }")
        File.WriteAllText(Path.Combine(Dir, "Lib.il"), Corlib & Lib3 & ".assembly extern Lib2 { .ver 1:0:0:0 }" & vbLf & ".assembly Lib { .ver 1:0:0:0 }" & vbLf &
            ".namespace Lib { .class public Greeter extends [mscorlib]System.Object {" & vbLf &
            ".method public static string Hello() { call string [Lib2]Lib2.Text::Get() ret } } }")
        File.WriteAllText(Path.Combine(Dir, "App.il"), Corlib & ".assembly extern Lib { .ver 1:0:0:0 }" & vbLf &
            ".assembly App { .ver 1:0:0:0 }" & vbLf & ".class public Program extends [mscorlib]System.Object {" & vbLf &
            ".method public static void Main() { .entrypoint call string [Lib]Lib.Greeter::Hello()" & vbLf &
            "call void [mscorlib]System.Console::WriteLine(string) ret } }")
        ' Assembly follows the reference chain from Lib3 up to App. Only App omits /DLL, so ilasm
        ' produces App.exe for it.
        Run(Path.Combine(Stubs, "ilasm.exe"), "Lib3.il /DLL", Dir)
        Run(Path.Combine(Stubs, "ilasm.exe"), "Lib2.il /DLL", Dir)
        Run(Path.Combine(Stubs, "ilasm.exe"), "Lib.il /DLL", Dir)
        Run(Path.Combine(Stubs, "ilasm.exe"), "App.il", Dir)
    End Sub

    Public Shared Function NewFolder() As String
        ' Format "N" gives 32 hex digits with no hyphens, which makes a name that is safe to use
        ' as a folder and cannot collide with an earlier run.
        Dim d As String = Path.Combine(Path.GetTempPath(), "fusion-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function FindStubs() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up parent folders from the test's base folder until it finds one that holds
        ' stubs/ildasm.exe.
        While Not File.Exists(Path.Combine(d, "stubs", "ildasm.exe"))
            ' BaseDirectory ends with a separator, and GetDirectoryName of "/x/bin/Debug/" returns
            ' "/x/bin/Debug" itself. Trimming first turns it into "/x/bin/Debug", whose parent is
            ' "/x/bin".
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(d, "stubs")
    End Function

    ''' <summary>Runs a program as the README's start does: stubs/ first on PATH, MONO_PATH set.</summary>
    Public Shared Function Run(ByVal program As String, ByVal args As String, ByVal workDir As String, Optional ByVal monoPath As String = "") As String
        Dim psi As New ProcessStartInfo(program, args)
        psi.UseShellExecute = False
        ' Only stdout is captured; stderr goes to the test runner. The exit code is not checked,
        ' so callers judge the outcome by the output and the files left behind.
        psi.RedirectStandardOutput = True
        psi.WorkingDirectory = workDir
        ' With stubs first on PATH, any ilasm or ildasm that the tool starts by bare name resolves
        ' to the stub copy.
        psi.EnvironmentVariables("PATH") = Stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        psi.EnvironmentVariables("MONO_PATH") = monoPath
        Using p As Process = Process.Start(psi)
            ' Reading all of stdout before waiting means a child that fills the pipe cannot block
            ' while this process waits for it to exit.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Function RunFusion(ByVal args As String, ByVal workDir As String) As String
        ' The tool's own assembly path is quoted because temp folders may contain spaces. The
        ' remaining args are passed through unchanged.
        Return Run("mono", """" & GetType(CFusion).Assembly.Location & """ " & args, workDir, Dir)
    End Function
End Class

Public Class FusionRunTests
    Implements IClassFixture(Of FixtureAssemblies)

    Private ReadOnly fx As FixtureAssemblies
    ''' <summary>
    ''' xUnit constructs this class once per test, so each test gets a fresh work folder and its own
    ''' copy of exclude.xml.
    ''' </summary>
    Private ReadOnly work As String = FixtureAssemblies.NewFolder()

    Public Sub New(ByVal fixture As FixtureAssemblies)
        fx = fixture
        File.Copy(Path.Combine(FixtureAssemblies.Stubs, "..", "src", "exclude.xml"), Path.Combine(work, "exclude.xml"))
    End Sub

    <Fact>
    Public Sub Merge_MakesOneExeThatRunsWithoutItsDependencies_AndDeclaresEachOtherExternOnce()
        ' Positionals name the input and the output. "-e Lib3" keeps Lib3 as an external reference
        ' instead of merging it.
        Dim output As String = fx.RunFusion("""" & Path.Combine(fx.Dir, "App.exe") & """ Merged.exe -e Lib3", work)

        ' Expects the numbered list of merged dependencies. Lib3 is excluded, and mscorlib is
        ' absent from the output.
        Assert.Contains("[1] Lib" & vbLf & "[2] Lib2" & vbLf, output)
        Dim externs As New List(Of String)
        For Each line As String In File.ReadAllLines(Path.Combine(work, "Merged.il"))
            ' ".assembly extern " is 17 characters long, so Substring(17) leaves the assembly
            ' name.
            If line.StartsWith(".assembly extern ") Then externs.Add(line.Substring(17).Trim())
        Next
        ' Exact order and count: Lib and Lib2 are merged in, so they must not be declared. Lib3 is
        ' referenced by both, yet it must appear only once.
        Assert.Equal({"mscorlib", "Lib3"}, externs)
        Assert.DoesNotContain("mscorlib", output)
        ' Nothing from Dir is copied into work, and this Run leaves MONO_PATH empty. Merged.exe
        ' therefore succeeds only if Lib's code is inside it.
        Assert.False(File.Exists(Path.Combine(work, "Lib.dll")))
        Assert.Equal("hello from lib", FixtureAssemblies.Run("mono", "Merged.exe", work).Trim())
    End Sub

    <Fact>
    Public Sub InputAndOutputSwitches_OverrideThePositionals_AndDllOutputIsALibrary()
        ' The none.exe positionals must lose to -i and -o.
        fx.RunFusion("none.exe none.exe -i """ & Path.Combine(fx.Dir, "App.exe") & """ -o Merged.v2.dll", work)

        Dim pe() As Byte = File.ReadAllBytes(Path.Combine(work, "Merged.v2.dll"))
        ' Offset 0x3C holds the offset of the "PE\0\0" signature. The COFF header follows those 4
        ' bytes, and its Characteristics field sits 18 bytes in, giving 4 + 18 = 22. Bit 0x2000
        ' marks a DLL.
        Dim characteristics As Int32 = BitConverter.ToUInt16(pe, BitConverter.ToInt32(pe, &H3C) + 22)
        Assert.Equal(&H2000, characteristics And &H2000)
        Assert.False(File.Exists(Path.Combine(work, "none.exe")))
    End Sub

    <Fact>
    Public Sub ToolFailure_PrintsFailedWithExitCodeAndParameters_AndStops()
        ' No "missing" folder exists in work, and the test expects ildasm.exe to return 1 for that
        ' output path.
        Dim output As String = fx.RunFusion("""" & Path.Combine(fx.Dir, "App.exe") & """ missing/Out.exe", work)

        Assert.Contains("[FAILED]" & vbLf & "[Error] ildasm.exe returned 1" & vbLf & "Parameters: /OUT:missing/Out.il", output)
        ' After the first tool failure, no later step may start.
        Assert.DoesNotContain("Deassembling dependencies", output)
    End Sub

    <Fact>
    Public Sub NothingLeftToMerge_WarnsOfMissingExcludeXml_AndStopsWithNone()
        ' Deleting exclude.xml provokes the warning; the -e switch then supplies the only
        ' exclusion.
        File.Delete(Path.Combine(work, "exclude.xml"))
        ' Lib3 references nothing but mscorlib, so once mscorlib is excluded there is nothing to
        ' merge.
        Dim output As String = RunMain(work, Path.Combine(fx.Dir, "Lib3.dll"), "Out.exe", "-e", "mscorlib")

        Assert.Contains("[Warning] exclude.xml not found", output)
        Assert.Contains(" [NONE]", output)
        Assert.DoesNotContain("Deassembling", output)
    End Sub

    <Fact>
    Public Sub Usage_OnFewerThanTwoArguments_OrASwitchWithoutItsValue()
        Assert.Contains("Usage:", RunMain(work, "App.exe"))
        ' -o is the last argument, so its value is missing.
        Assert.Contains("Usage:", RunMain(work, "App.exe", "Out.exe", "-o"))
    End Sub

    ''' <summary>Runs CFusion.Main in this process, in workDir, and returns what it printed.</summary>
    Friend Shared Function RunMain(ByVal workDir As String, ByVal ParamArray args() As String) As String
        Dim oldOut As TextWriter = Console.Out
        Dim oldDir As String = Environment.CurrentDirectory
        Dim sw As New StringWriter
        Try
            Console.SetOut(sw)
            ' Main resolves exclude.xml and relative paths against the current folder.
            Environment.CurrentDirectory = workDir
            CFusion.Main(args)
        Finally
            Console.SetOut(oldOut)
            Environment.CurrentDirectory = oldDir
        End Try
        Return sw.ToString()
    End Function
End Class

Public Class CParserTests

    <Fact>
    Public Sub HasSwitch_FindsTheShortOrLongForm()
        Dim p As New CParser({"in.exe", "out.exe", "--exclude", "x"})
        Assert.True(p.HasSwitch("-e", "--exclude"))
        Assert.False(p.HasSwitch("-i", "--input"))
    End Sub

    <Fact>
    Public Sub GetSwitchParam_ReadsTheNthValueAfterTheLastOccurrence()
        ' The last occurrence of either form is "--output". Value 1 is the next argument and value
        ' 2 the one after; the earlier "-o first.exe" is ignored.
        Dim p As New CParser({"-o", "first.exe", "in.exe", "--output", "second.exe", "third.exe"})
        Assert.Equal("second.exe", p.GetSwitchParam("-o", "--output", 1))
        Assert.Equal("third.exe", p.GetSwitchParam("-o", "--output", 2))
    End Sub

    <Fact>
    Public Sub GetSwitchParam_ThrowsBadCmd_WhenTheSwitchOrItsValueIsMissing()
        ' "-x" is absent, "-e" is followed by another switch rather than a value, and "-i" is the
        ' last argument.
        Dim p As New CParser({"in.exe", "-e", "-o", "out.exe", "-i"})
        Assert.Throws(Of CParser.BadCmdException)(Function() p.GetSwitchParam("-x", "--extra", 1))
        Assert.Throws(Of CParser.BadCmdException)(Function() p.GetSwitchParam("-e", "--exclude", 1))
        Assert.Throws(Of CParser.BadCmdException)(Function() p.GetSwitchParam("-i", "--input", 1))
    End Sub
End Class

Public Class CDependenciesWalkerTests

    <Fact>
    Public Sub GetFusionDep_LeavesOutTheExcludeXmlAndCommandLinePatterns_IgnoringCase()
        Dim work As String = FixtureAssemblies.NewFolder()
        File.WriteAllText(Path.Combine(work, "exclude.xml"), "<excludes><exclude>MSCORLIB</exclude><exclude>system*</exclude></excludes>")
        ' GetFusionDep takes no parser, so the shared CFusion.p must be set first. Both values
        ' after -e are expected to act as patterns.
        CFusion.p = New CParser({"in.exe", "out.exe", "-e", "XUNIT*", "Microsoft.*"})
        Dim oldDir As String = Environment.CurrentDirectory
        Dim names As New List(Of String)
        Try
            ' exclude.xml is read from the current folder.
            Environment.CurrentDirectory = work
            For Each n As AssemblyName In New CDependenciesWalker().GetFusionDep(GetType(CDependenciesWalkerTests).Assembly)
                names.Add(n.Name)
            Next
        Finally
            Environment.CurrentDirectory = oldDir
        End Try

        ' The test assembly's reference to the tool itself must survive filtering, which shows
        ' that filtering removes only matches.
        Assert.Contains("fusion", names)
        Assert.DoesNotContain(names, Function(n) n = "mscorlib" OrElse n.StartsWith("System") OrElse n.StartsWith("xunit") OrElse n.StartsWith("Microsoft."))
    End Sub
End Class

Public Class CIlFileTests

    Private Shared Function IlFile(ByVal text As String) As String
        ' A new folder for every call keeps tests from sharing one x.il.
        Dim f As String = Path.Combine(FixtureAssemblies.NewFolder(), "x.il")
        File.WriteAllText(f, text)
        Return f
    End Function

    <Fact>
    Public Sub RemoveExterns_RemovesOnlyTheNamedExternBlocks()
        Dim f As String = IlFile(".assembly extern mscorlib { .ver 4:0:0:0 }" & vbLf & ".assembly extern Lib" & vbLf & "{" & vbLf & "  .ver 1:0:0:0" & vbLf & "}" & vbLf & ".assembly App { }")
        Dim oldOut As TextWriter = Console.Out
        ' RemoveExterns writes to the console; its output is discarded here.
        Console.SetOut(New StringWriter)
        Try
            Call New CIlFile(f).RemoveExterns({New AssemblyName("Lib")})
        Finally
            Console.SetOut(oldOut)
        End Try

        ' Only the multi-line Lib block goes, and it leaves one empty line behind: two line feeds
        ' now sit between the remaining declarations.
        Assert.Equal(".assembly extern mscorlib { .ver 4:0:0:0 }" & vbLf & vbLf & ".assembly App { }", File.ReadAllText(f))
    End Sub

    <Fact>
    Public Sub GetCode_TakesNamespacesClassesAndDataBlocks_NotTheAssemblyHeader()
        Dim f As String = IlFile(".assembly Lib { .ver 1:0:0:0 }" & vbLf & ".class B extends X { .method m() { ret } }" & vbLf &
            ".namespace N { .class A { } }" & vbLf & ".data D = bytearray (01 02)")

        ' Output is grouped as namespaces, then classes, then data, each followed by a line feed,
        ' whatever their order in the file. The .assembly header is dropped.
        Assert.Equal(".namespace N { .class A { } }" & vbLf & ".class B extends X { .method m() { ret } }" & vbLf & ".data D = bytearray (01 02)" & vbLf,
            New CIlFile(f).GetCode())
    End Sub

    <Fact>
    Public Sub AddILAppendsOnANewLine_AndReplaceExternCallsRescopesOrUnscopesTypes()
        Dim f As String = IlFile("call string [Lib]Lib.Greeter::Hello()")
        Dim il As New CIlFile(f)
        il.AddIL("newobj instance void [Lib]Lib.Greeter::.ctor()")
        ' The rewrite applies to every line, including the one just added.
        il.ReplaceExternCalls("Lib", "Other")
        Assert.Equal("call string [Other]Lib.Greeter::Hello()" & vbLf & "newobj instance void [Other]Lib.Greeter::.ctor()", File.ReadAllText(f))

        ' An empty new name removes the bracketed scope, so the type is referenced as local to the
        ' same assembly.
        il.ReplaceExternCalls("Other", "")
        Assert.Equal("call string Lib.Greeter::Hello()" & vbLf & "newobj instance void Lib.Greeter::.ctor()", File.ReadAllText(f))
    End Sub
End Class

End Namespace
