' Merges a .NET assembly with the assemblies it references into one output assembly by
' disassembling each to IL text, editing that text and reassembling it. Main loads the input and
' walks its references recursively, dropping names matched by -e switches or by exclude.xml
' patterns. It runs ildasm on the input and on each remaining dependency, then edits the input's
' IL. The edits remove the externs of merged assemblies, declare the externs those dependencies
' still need, append their namespace, class and data blocks, and strip "[Name]" scope prefixes
' before ilasm builds the result. The parser is held in a shared field so the walker can read
' exclusion switches. Every CIlFile edit rereads and rewrites the whole file, so the steps must
' run in this order.
Option Compare Text

Imports System.Reflection
Imports System.Xml
Imports System.IO

Namespace Fusion
Class CFusion

    ''' <summary>
    ''' Shared so that CDependenciesWalker.GetFusionDep can read the -e switches; Main sets it
    ''' before any walker runs, and GetFusionDep depends on that.
    ''' </summary>
    Public Shared p As CParser

    Shared Sub Main(ByVal args() As String)

        p = New CParser(args)

        Try
            Console.Write("Evmenia Assembly Fusion.net 0.1 alpha" & vbLf & _
                "Copyright (C) 2002 by Garbebex Vallavo" & vbLf & _
                "http://www.evmenia.example/fusion" & vbLf & vbLf)

            ' Two arguments are demanded even when -i and -o are used; the thrown exception
            ' reaches the catch below, which prints usage instead of an error.
            If args.Length < 2 Then
                Throw New CParser.BadCmdException
            End If

            Dim sInput As String
            Dim sOutput As String

            ' A switch takes priority over the positional argument. For "a.exe b.exe -o c.dll",
            ' sOutput becomes "c.dll" and args(1) is ignored.
            sInput = If(p.HasSwitch("-i", "--input"), p.GetSwitchParam("-i", "--input", 1), args(0))
            sOutput = If(p.HasSwitch("-o", "--output"), p.GetSwitchParam("-o", "--output", 1), args(1))

            Dim theAssembly As Assembly
            Console.WriteLine("Loading assembly")
            Console.Write("- " & sInput)
            theAssembly = Assembly.LoadFrom(sInput)
            Console.WriteLine(" [DONE]")

            Dim dw As New CDependenciesWalker
            Dim Dependencies() As AssemblyName
            Console.Write(vbLf & "Getting dependencies")
            ' Dependencies is every transitive reference minus exclusions, and these get merged.
            ' DepExtern holds references of those dependencies that are neither merged nor
            ' referenced by the input, so they need new extern declarations.
            Dependencies = dw.GetFusionDep(theAssembly)
            Dim DepExtern() As AssemblyName = dw.GetImportDep(Dependencies, theAssembly)

            ' With nothing to merge, the program stops before any ildasm run, so no IL files are
            ' written.
            If Dependencies.Length > 0 Then
                Console.WriteLine(" [DONE]")
            Else
                Console.WriteLine(" [NONE]")
                Exit Sub
            End If

            For i As Int32 = 0 To Dependencies.GetUpperBound(0)
                Console.WriteLine("[" & (i + 1).ToString & "] " & Dependencies(i).Name)
            Next

            Dim sOutputName As String = Nothing
            Dim sOutputExt As String = Nothing

            ' A name without a dot is treated as an executable: "merged" gives name "merged" and
            ' extension "exe".
            If sOutput.LastIndexOf("."c) = -1 Then
                sOutputName = sOutput
                sOutputExt = "exe"
            Else
                ' The last dot-separated part is the extension. "merged.v2.dll" gives "merged.v2"
                ' and "dll".
                Dim sSplittedOutput() As String = sOutput.Split("."c)
                sOutputExt = sSplittedOutput(sSplittedOutput.GetUpperBound(0))
                sOutputName = sOutput.Substring(0, sOutput.Length - sOutputExt.Length - 1)
            End If

            ' The assembly path is quoted so paths with spaces stay one argument; the .il file
            ' lands in the current directory, where later steps reopen it by the same name.
            Dim sIldasmParam As String = "/OUT:" & sOutputName & ".il """ & theAssembly.Location & """"

            Dim nProcRetVal As Int32

            Console.WriteLine(vbLf & "Deassembling input")
            Console.Write("- " & sInput & " to " & sOutputName & ".il")

            nProcRetVal = RunIldasm(sIldasmParam)

            If nProcRetVal = 0 Then
                Console.WriteLine(" [DONE]")
            Else
                Console.WriteLine(" [FAILED]")
                Console.WriteLine("[Error] ildasm.exe returned " & nProcRetVal)
                Console.WriteLine("Parameters: " & sIldasmParam)
                Exit Sub
            End If

            Console.WriteLine(vbLf & "Deassembling dependencies")

            For i As Int32 = 0 To Dependencies.GetUpperBound(0)
                ' Loading by full name resolves the dependency the same way the walker did, giving
                ' the file location that ildasm needs.
                Dim a As Assembly = Assembly.Load(Dependencies(i).FullName)
                sIldasmParam = "/OUT:" & Dependencies(i).Name & ".il """ & a.Location & """"

                Console.Write("- " & Dependencies(i).Name & " to " & Dependencies(i).Name & ".il")

                nProcRetVal = RunIldasm(sIldasmParam)

                If nProcRetVal = 0 Then
                    Console.WriteLine(" [DONE]")
                Else
                    Console.WriteLine(" [FAILED]")
                    Console.WriteLine("[Error] ildasm.exe returned " & nProcRetVal)
                    Console.WriteLine("Parameters: " & sIldasmParam)
                    Exit Sub
                End If
            Next

            Console.WriteLine(vbLf & "Removing extern references")

            ' Once their code is copied in, the merged assemblies must no longer be declared as
            ' externs of the output.
            Dim iOutput As New CIlFile(sOutputName & ".il")
            iOutput.RemoveExterns(Dependencies)

            Dim sExterns As String = ""
            For i As Int32 = 0 To DepExtern.GetUpperBound(0)
                sExterns &= vbLf & ".assembly extern " & DepExtern(i).Name & vbLf & "{" & vbLf
                Dim sPKT() As Byte = DepExtern(i).GetPublicKeyToken
                ' A token is written only when the array holds more than one byte; an empty token,
                ' whose upper bound is -1, writes none.
                If sPKT.GetUpperBound(0) > 0 Then
                    Dim sPKS As String = ""
                    For u As Int32 = 0 To sPKT.GetUpperBound(0)
                        ' Format "x" gives lowercase hex without padding: byte 10 becomes "a" and
                        ' byte 171 becomes "ab".
                        sPKS &= sPKT(u).ToString("x") & " "
                    Next
                    sExterns &= ".publickeytoken = (" & sPKS & ")" & vbLf
                End If
                Dim sV As String = DepExtern(i).Version.ToString
                ' Version "1.0.3300.0" becomes "1:0:3300:0", the colon-separated form that the IL
                ' .ver directive uses.
                sV = sV.Replace("."c, ":"c)
                sExterns &= ".ver " & sV & vbLf & "}"
            Next

            ' With no externs to import, this step is skipped.
            If sExterns.Length > 0 Then
                Console.Write(vbLf & "Importing externs from dependencies" & vbLf & "- " & sOutputName & ".il")
                iOutput.AddIL(sExterns)
                Console.WriteLine(" [DONE]")
            End If

            Console.WriteLine(vbLf & "Importing code from dependencies")

            Dim sDepCode As String = ""
            For i As Int32 = 0 To Dependencies.GetUpperBound(0)
                Console.Write("- " & Dependencies(i).Name & ".il")
                Dim iDep As New CIlFile(Dependencies(i).Name & ".il")
                ' Only the namespace, class and data blocks of each dependency are taken; its
                ' assembly manifest and extern list stay behind.
                Dim sCode As String = iDep.GetCode
                sDepCode &= sCode
                Console.WriteLine(If(sCode.Length = 0, " [NONE]", " [DONE]"))
            Next

            If sDepCode.Length > 0 Then
                Console.Write(vbLf & "Adding namespaces to" & vbLf & "- " & sOutputName & ".il")
                iOutput.AddIL(sDepCode)
                Console.WriteLine(" [DONE]")
            Else
                ' If no dependency yielded code, the run ends here and ilasm is never started.
                Exit Sub
            End If

            Console.WriteLine(vbLf & "Removing externs calls from " & sOutputName & ".il")

            For i As Int32 = 0 To Dependencies.GetUpperBound(0)
                Console.Write("- " & Dependencies(i).Name)
                ' Replacing with an empty string turns a reference such as "[Lib]Ns.T::M" into
                ' "Ns.T::M", so it resolves to the types now inside the output itself.
                iOutput.ReplaceExternCalls(Dependencies(i).Name, "")
                Console.WriteLine(" [DONE]")
            Next

            Console.Write(vbLf & "Generating assembly " & vbLf & "- " & sOutputName & "." & sOutputExt)
            Dim sIlasmParam As String = sOutputName & ".il"
            ' Under Option Compare Text this test ignores case, so "Dll" also builds a library;
            ' every other extension is passed to ilasm without /DLL.
            If sOutputExt = "dll" Or sOutputExt = "DLL" Then sIlasmParam &= " /DLL"

            nProcRetVal = RunIlasm(sIlasmParam)

            If nProcRetVal = 0 Then
                Console.WriteLine(" [DONE]")
            Else
                Console.WriteLine(" [FAILED]")
                Console.WriteLine("[Error] ilasm.exe returned " & nProcRetVal)
                Console.WriteLine("Parameters: " & sIlasmParam)
                Exit Sub
            End If


        Catch be As CParser.BadCmdException
            CParser.BadCmdException.Usage()
        Catch e As Exception
            Console.WriteLine(vbLf & "[Error] " & e.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Blocks until ildasm exits; callers treat any nonzero exit code as failure and stop the run.
    ''' </summary>
    Private Shared Function RunIldasm(ByVal sParam As String) As Int32
        'Run ildasm and returns its exit code
        Dim p As Process = Process.Start("ildasm.exe", sParam)
        p.WaitForExit()
        Return p.ExitCode
    End Function

    Private Shared Function RunIlasm(ByVal sParam As String) As Int32
        'Run ilasm and returns its exit code
        Dim p As Process = Process.Start("ilasm.exe", sParam)
        p.WaitForExit()
        Return p.ExitCode
    End Function

End Class

''' <summary>
''' Looks up switches in the raw argument array; all lookups are linear scans over it.
''' </summary>
Class CParser

    Private m_args() As String

    Public Sub New(ByVal args() As String)
        m_args = args
    End Sub

    ''' <summary>
    ''' Matches whole tokens only; Option Compare Text makes "-I" count as "-i".
    ''' </summary>
    Public Function HasSwitch(ByVal ShortSwitch As String, ByVal LongSwitch As String) As Boolean

        For i As Int32 = m_args.GetLowerBound(0) To m_args.GetUpperBound(0)
            If m_args(i) = ShortSwitch Or m_args(i) = LongSwitch Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' The scan keeps going after a match, so the last occurrence of the switch wins. Given "a b -e
    ''' X Y", nParam 2 returns "Y" and nParam 3 throws BadCmdException, which GetFusionDep uses as
    ''' its stop signal.
    ''' </summary>
    Public Function GetSwitchParam(ByVal ShortSwitch As String, ByVal LongSwitch As String, ByVal nParam As Int32) As String

        'Return the "nParam"th param after "Switch"

        Dim iFoundSwitch As Int32 = -1

        For i As Int32 = 0 To m_args.GetUpperBound(0)
            If m_args(i) = ShortSwitch Or m_args(i) = LongSwitch Then
                iFoundSwitch = i
            End If
        Next

        If iFoundSwitch = -1 Then
            Throw New BadCmdException
        Else
            Try
                ' Stops at the next switch, so "-e A -o out" yields only "A" for -e.
                If m_args(iFoundSwitch + nParam).StartsWith("-") Then Throw New BadCmdException
                Return m_args(iFoundSwitch + nParam)
            Catch ae As IndexOutOfRangeException
                Throw New BadCmdException
            End Try
        End If

    End Function

    ''' <summary>
    ''' Carries no message; Main catches it separately to print usage instead of an error line.
    ''' </summary>
    Public Class BadCmdException
        Inherits System.Exception

        Public Shared Sub Usage()

            Console.WriteLine("Usage:")
            Console.WriteLine(" fusion input.exe output.exe [-e namespace1 namespace2...]")
            Console.WriteLine(vbLf & "Options:")
            Console.WriteLine(" -e ""namespace"" Exclude an assembly from fusion")

        End Sub

    End Class
End Class
Class CDependenciesWalker

    ''' <summary>
    ''' Makes the missing exclude.xml warning appear once per walker, though the file is tried once
    ''' for each dependency.
    ''' </summary>
    Protected m_bExcludeNotFoundWarning As Boolean = False

    ''' <summary>
    ''' Accumulates every name seen across the recursive calls and starts empty. Because it belongs
    ''' to the instance, reusing a walker returns everything gathered by earlier walks too.
    ''' </summary>
    Private m_ReferencedAssemblies(-1) As AssemblyName

#Region "Get Dependencies"

    Function GetDep(ByVal thisAssemblyName As AssemblyName) As System.Reflection.AssemblyName()

        Dim thisAssembly As Assembly = Assembly.Load(thisAssemblyName)
        GetDep = GetDep(thisAssembly)

    End Function

    ''' <summary>
    ''' A name is recorded before its own references are walked, so a reference cycle ends when
    ''' IsDuplicated finds it already present. The returned array is the shared accumulator, not
    ''' only this assembly's references.
    ''' </summary>
    Function GetDep(ByVal objAssembly As Assembly) As System.Reflection.AssemblyName()

        Dim objReferenced() As AssemblyName = objAssembly.GetReferencedAssemblies

        For i As Int32 = 0 To objReferenced.GetUpperBound(0)
            If Not IsDuplicated(objReferenced(i), m_ReferencedAssemblies) Then
                m_ReferencedAssemblies = SmartAdd(objReferenced(i), m_ReferencedAssemblies)
                Dim nextAssembly As Assembly = Assembly.Load(objReferenced(i))
                Dim ret() As AssemblyName = GetDep(nextAssembly)
                m_ReferencedAssemblies = SmartAdd(m_ReferencedAssemblies, ret)
            End If
        Next

        Return m_ReferencedAssemblies

    End Function

#End Region

#Region "Get Fusion Dependencies"

    Function GetFusionDep(ByVal objAssembly As Assembly) As System.Reflection.AssemblyName()

        Dim Dependencies_out() As AssemblyName = GetDep(objAssembly)
        Dim Excludes As New ArrayList
        Dim Dependencies As New ArrayList

        Try
            Dim i As Int32 = 1
            ' Reads the -e arguments 1, 2, 3 and so on; the BadCmdException raised past the last
            ' one (or at the next switch or a missing -e) ends the loop and is swallowed by the
            ' empty catch.
            While CFusion.p.GetSwitchParam("-e", "--exclude", i) <> ""
                Excludes.Add(CFusion.p.GetSwitchParam("-e", "--exclude", i))
                i += 1
            End While
        Catch be As CParser.BadCmdException
        End Try

        'Processing External exclusions
        For i As Int32 = 0 To Dependencies_out.GetUpperBound(0)

            Dim ExcludeAssy As Boolean = False

            'Should I exclude it? (exclude.xml)

            Try
                ' Read from the current directory for each dependency. A null resolver keeps the
                ' reader from fetching external resources such as DTDs.
                Dim xml As New XmlTextReader("exclude.xml")
                xml.XmlResolver = Nothing
                While xml.Read
                    If xml.NodeType = XmlNodeType.Element Then
                        If xml.Name = "exclude" Then
                            ' This moves to the element's text, whose value serves as a Like
                            ' pattern: "<exclude>System*</exclude>" excludes "System.Xml",
                            ' ignoring case under Option Compare Text.
                            xml.Read()
                            If Dependencies_out(i).Name Like xml.Value Then
                                ExcludeAssy = True
                                Exit While
                            End If
                        End If
                    End If
                End While
                xml.Close()
            Catch fnf As FileNotFoundException
                If Not m_bExcludeNotFoundWarning Then Console.WriteLine(vbLf & "[Warning] exclude.xml not found")
                m_bExcludeNotFoundWarning = True
            End Try

            'Should I exclude it? (commandline)

            For j As Int32 = 0 To Dependencies_out.GetUpperBound(0)
                For k As Int32 = 0 To Excludes.Count - 1
                    ' Command-line patterns use the same Like matching as exclude.xml, so "-e
                    ' Lib*" excludes "LibCore".
                    If Dependencies_out(i).Name Like CStr(Excludes.Item(k)) Then
                        ExcludeAssy = True
                        Exit For
                    End If
                Next
            Next

            'Adding assembly if not excluded

            If Not ExcludeAssy Then
                Dependencies.Add(Dependencies_out(i))
            End If

        Next

        ' The type argument makes ToArray return a typed AssemblyName array instead of Object().
        Return Dependencies.ToArray(GetType(AssemblyName))

    End Function

    ''' <summary>
    ''' For each merged assembly, collects its transitive references that the input does not
    ''' reference, that are not merged, and that were not already collected. If merged A references
    ''' excluded B and mscorlib, B is returned while mscorlib is skipped because the input already
    ''' references it.
    ''' </summary>
    Function GetImportDep(ByVal DepArr() As AssemblyName, ByVal objInput As Assembly) As AssemblyName()

        Dim InputRef() As AssemblyName = objInput.GetReferencedAssemblies
        Dim objReturn As New ArrayList
        For Each objAssy As AssemblyName In DepArr

            ' A walker of its own gives this dependency's references alone, not all gathered so far.
            Dim dependencies() As AssemblyName = New CDependenciesWalker().GetDep(objAssy)
            For Each DepAssyName As AssemblyName In dependencies

                If Not IsDuplicated(DepAssyName, InputRef) AndAlso Not IsDuplicated(DepAssyName, DepArr) AndAlso Not IsDuplicated(DepAssyName, objReturn.ToArray(GetType(AssemblyName))) Then
                    objReturn.Add(DepAssyName)
                End If


            Next

        Next

        Return objReturn.ToArray(GetType(AssemblyName))

    End Function

#End Region

#Region "Smart Add"

    ''' <summary>
    ''' ColCount counts pairs that are the same object, and the result is sized from it. Arr1 is
    ''' copied first, then each Arr2 item not already present by FullName goes to slot i +
    ''' Arr1.Length, so positions follow Arr2's index.
    ''' </summary>
    Protected Shared Function SmartAdd(ByVal Arr1() As AssemblyName, ByVal Arr2() As AssemblyName) As AssemblyName()

        Dim ColCount As Int32 = 0
        For i As Int32 = 0 To Arr1.GetUpperBound(0)
            Dim j As Int32 = 0
            While j <= Arr2.GetUpperBound(0)
                If Arr1(i) Is Arr2(j) Then
                    ColCount += 1
                End If
                j += 1
            End While
        Next

        Dim iNewArrSize As Int32 = Arr1.Length + Arr2.Length - ColCount
        Dim Ret(iNewArrSize - 1) As AssemblyName
        Arr1.CopyTo(Ret, 0)

        For i As Int32 = 0 To Arr2.GetUpperBound(0) - 1
            If Not IsDuplicated(Arr2(i), Ret) Then
                Ret(i + Arr1.Length) = Arr2(i)
            End If
        Next

        Return Ret

    End Function

    ''' <summary>
    ''' Returns the same array unchanged when the name is present; otherwise it builds a new array
    ''' one longer with the name at the end.
    ''' </summary>
    Protected Shared Function SmartAdd(ByVal objName As AssemblyName, ByVal Arr() As AssemblyName) As AssemblyName()

        'Do not add objName if exists in Arr

        If IsDuplicated(objName, Arr) Then
            Return Arr
        Else
            Dim iNewArrSize As Int32 = Arr.Length + 1
            Dim Ret(iNewArrSize - 1) As AssemblyName
            Arr.CopyTo(Ret, 0)
            Ret(iNewArrSize - 1) = objName
            Return Ret
        End If

    End Function

    ''' <summary>
    ''' Compares FullName, which includes version, culture and public key token, so two versions of
    ''' one library count as distinct. Option Compare Text makes the comparison case-insensitive.
    ''' </summary>
    Protected Shared Function IsDuplicated(ByVal objName As AssemblyName, ByVal objArr() As AssemblyName) As Boolean

        For i As Int32 = 0 To objArr.GetUpperBound(0)
            If objName.FullName = objArr(i).FullName Then Return True
        Next
        Return False

    End Function

#End Region

End Class

''' <summary>
''' Each operation reads the whole IL file and, when editing, overwrites it, so no state is kept
''' between calls except the path.
''' </summary>
Class CIlFile

    Private m_path As String

    Public Sub New(ByVal path As String)
        m_path = path
    End Sub

    Function ReadToEnd() As String

        Dim sr As New StreamReader(m_path)
        ReadToEnd = sr.ReadToEnd
        sr.Close()

    End Function

    Sub RemoveExterns(ByVal Assemblies() As AssemblyName)
        'Removes all the references to externs

        Dim txt As String = ReadToEnd()
        For i As Int32 = 0 To Assemblies.GetUpperBound(0)
            ' The name must be followed by white space, so "Lib" does not match "LibCore".
            Dim m As Match = Regex.Match(txt, "\.assembly extern " & Regex.Escape(Assemblies(i).Name) & "\s")
            Dim j As Int32 = If(m.Success, m.Index, -1)
            If j > -1 Then
                Console.Write(" - " & Assemblies(i).Name)
                ' Starting at the directive, this finds the first "{" and its matching "}"; the +1
                ' includes that brace, so the whole ".assembly extern Lib { ... }" block is cut.
                Dim NextBrace As Int32 = GetCloseBraceIndex(txt, j, "{"c, "}"c) + 1
                txt = txt.Remove(j, NextBrace - j)
                Console.WriteLine(" [DONE]")
            End If
        Next

        ' The file is overwritten even when no extern matched.
        Dim sw As New StreamWriter(m_path)
        sw.Write(txt)
        sw.Close()

    End Sub

    ''' <summary>
    ''' nDepth -1 means no opener has been seen yet, and a closer before any opener returns -1. The
    ''' first index where depth drops back to 0 is returned. For "a{b{c}d}" from 0, depth goes 1, 2,
    ''' 1, 0 and the result is 7.
    ''' </summary>
    Protected Function GetCloseBraceIndex(ByVal sIn As String, ByVal nStart As Int32, ByVal sOpenChar As Char, ByVal sCloseChar As Char) As Int32

        Dim nDepth As Int32 = -1

        For i As Int32 = nStart To sIn.Length - 1
            If sIn.Chars(i) = sOpenChar Then
                If nDepth = -1 Then
                    nDepth = 1
                Else
                    nDepth += 1
                End If
            ElseIf sIn.Chars(i) = sCloseChar Then
                If nDepth < 1 Then
                    Return -1
                End If
                nDepth -= 1
            End If

            If nDepth = 0 Then
                Return i
            End If

        Next

        Return -1

    End Function

    ''' <summary>
    ''' Each loop cuts the first match out of the working text, so the next IndexOf finds the next
    ''' block. Namespaces go first, so a later .class search meets only classes outside any
    ''' namespace.
    ''' </summary>
    Function GetCode() As String

        Dim strInput As String = ReadToEnd()
        Dim sNS As String = ""
        Dim x As Int32 = strInput.IndexOf(".namespace")
        While x <> -1
            Dim nextBrace As Int32 = GetCloseBraceIndex(strInput, x, "{"c, "}"c) + 1
            sNS &= strInput.Substring(x, nextBrace - x) & vbLf
            strInput = strInput.Remove(x, nextBrace - x)
            x = strInput.IndexOf(".namespace")
        End While

        x = strInput.IndexOf(".class")
        While x <> -1
            Dim nextBrace As Int32 = GetCloseBraceIndex(strInput, x, "{"c, "}"c) + 1
            sNS &= strInput.Substring(x, nextBrace - x) & vbLf
            strInput = strInput.Remove(x, nextBrace - x)
            x = strInput.IndexOf(".class")
        End While

        x = strInput.IndexOf(".data")
        While x <> -1
            ' Data directives keep their bytes in parentheses, as in ".data D_1 = bytearray (01
            ' 02)", so parentheses are matched here instead of braces.
            Dim nextBrace As Int32 = GetCloseBraceIndex(strInput, x, "("c, ")"c) + 1
            sNS &= strInput.Substring(x, nextBrace - x) & vbLf
            strInput = strInput.Remove(x, nextBrace - x)
            x = strInput.IndexOf(".data")
        End While

        GetCode = sNS

    End Function

    Sub AddIL(ByVal sNamespaces As String)

        Dim strInput As String = ReadToEnd()
        Dim sw As New StreamWriter(m_path)
        ' The added text always follows a line feed, so it never joins the file's last line.
        sw.Write(strInput & vbLf & sNamespaces)
        sw.Close()

    End Sub

    Public Sub ReplaceExternCalls(ByVal sNamespace As String, ByVal sNewNamespace As String)

        Dim strInput As String = ReadToEnd()
        ' String.Replace is ordinal and ignores Option Compare Text, so the case must match
        ' exactly. With a new name "X", "[Lib]Ns.T" becomes "[X]Ns.T".
        strInput = strInput.Replace("[" & sNamespace & "]", If(sNewNamespace.Length = 0, "", "[" & sNewNamespace & "]"))
        Dim sw As New StreamWriter(m_path)
        sw.Write(strInput)
        sw.Close()

    End Sub

End Class
End Namespace
