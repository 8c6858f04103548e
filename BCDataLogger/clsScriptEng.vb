Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace VBScriptEngine
    ''' <summary>
    ''' Compiles the VB script of a Program "VB" element and runs it, as clsBatchDataLogger calls it.
    ''' ScriptCode is the body of a function (compiled with Roslyn, Option Strict Off, imports System,
    ''' System.Collections.Generic, Microsoft.VisualBasic) that receives the eight arguments
    ''' ExecuteAssembly is given:
    '''   Inputs() As Single       Input1 to Input4, then EFT (hours)
    '''   LoopNames() As String    the loops' names; PV(), SP(), Output() As Single in the same order
    '''   Statics() As Single      the element's 16 static variables, Statics(0) to Statics(15)
    '''   Globals() As Single      the batch's 16 global variables, Globals(0) to Globals(15)
    '''   DBName As String         the batch database
    ''' and returns the element's value, e.g. "Statics(0) += Inputs(0) : Return Statics(0) / 2".
    ''' </summary>
    Public Class clsScriptEng
        Implements IDisposable

        Private Const ClassName As String = "BioCommandScript"
        Private Const MethodName As String = "Evaluate"
        Private moErrLog As NbsEventLogger.NBSEventLogger
        Private msCode As String = ""

        Public Property ErrorLogger() As NbsEventLogger.NBSEventLogger
            Get
                Return moErrLog
            End Get
            Set(ByVal Value As NbsEventLogger.NBSEventLogger)
                moErrLog = Value
            End Set
        End Property

        Public Property ScriptCode() As String
            Get
                Return msCode
            End Get
            Set(ByVal Value As String)
                msCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Compiles ScriptCode into an assembly in memory; Nothing when it does not compile (the
        ''' compiler's errors go to ErrorLogger).
        ''' </summary>
        Public Function CompileToAssembly() As Reflection.Assembly
            Dim src As String = "Public Class " & ClassName & vbLf &
                "Public Function " & MethodName & "(ByVal Inputs() As Single, ByVal LoopNames() As String, ByVal PV() As Single, ByVal SP() As Single, ByVal Output() As Single, ByVal Statics() As Single, ByVal Globals() As Single, ByVal DBName As String) As Object" & vbLf &
                msCode & vbLf & "End Function" & vbLf & "End Class"
            Try
                Dim refs As New List(Of MetadataReference)
                For Each t As Type In New Type() {GetType(Object), GetType(Uri), GetType(Linq.Enumerable), GetType(Microsoft.VisualBasic.Strings)}
                    refs.Add(MetadataReference.CreateFromFile(t.Assembly.Location))
                Next
                Dim opts As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
                    globalImports:=GlobalImport.Parse("System", "System.Collections.Generic", "Microsoft.VisualBasic"),
                    optionStrict:=OptionStrict.Off)
                Dim comp As VisualBasicCompilation = VisualBasicCompilation.Create("Script" & Guid.NewGuid.ToString("N"),
                    New SyntaxTree() {VisualBasicSyntaxTree.ParseText(src)}, refs, opts)
                Using ms As New IO.MemoryStream
                    Dim res As Emit.EmitResult = comp.Emit(ms)
                    If res.Success Then Return Reflection.Assembly.Load(ms.ToArray)
                    Dim msg As String = ""
                    For Each d As Diagnostic In res.Diagnostics
                        If d.Severity = DiagnosticSeverity.Error Then msg &= vbCrLf & "line " & (d.Location.GetLineSpan.StartLinePosition.Line - 1) & ": " & d.GetMessage
                    Next
                    LogError("Script does not compile:" & msg)
                End Using
            Catch ex As Exception
                LogError("Error in clsScriptEng.CompileToAssembly - " & ex.ToString)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs a compiled script with the eight arguments. Returns {value, Statics, Globals} with the
        ''' arrays as the script left them, or {Nothing, "Script Error", message} when it throws.
        ''' </summary>
        Public Function ExecuteAssembly(ByVal Asm As Reflection.Assembly, ByVal Args() As Object) As Object()
            Try
                Dim t As Type = Asm.GetType(ClassName)
                Dim res As Object = t.GetMethod(MethodName).Invoke(Activator.CreateInstance(t), Args)
                Return New Object() {res, Args(5), Args(6)}
            Catch ex As Exception
                Dim inner As Exception = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Return New Object() {Nothing, "Script Error", inner.Message}
            End Try
        End Function

        Private Sub LogError(ByVal Msg As String)
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, Msg)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            msCode = ""
        End Sub
    End Class
End Namespace
