' Stand-in for the Windows Script Control (ProgId scriptcontrol), handing on to Jint. The language is JScript.
Imports System.Runtime.InteropServices

Namespace MSScriptControl
    <ComVisible(True), ProgId("scriptcontrol")>
    Public Class ScriptControl
        Private ReadOnly moEngine As New Jint.Engine()
        Public Property Language As String = "JScript"
        Public Property UseSafeSubset As Boolean

        ''' <summary>Evaluates the expression or statements at global scope and gives the value.</summary>
        Public Function Eval(Expression As String) As Object
            Return moEngine.Evaluate(Expression).ToObject()
        End Function
        Public Sub AddCode(Code As String)
            moEngine.Execute(Code)
        End Sub
        ''' <summary>Calls the global function with the arguments; its value as .NET gives it (numbers as Double).</summary>
        Public Function Run(ProcedureName As String, ParamArray Parameters() As Object) As Object
            Return moEngine.Invoke(ProcedureName, Parameters).ToObject()
        End Function
    End Class
End Namespace
