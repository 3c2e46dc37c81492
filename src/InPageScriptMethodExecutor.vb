Imports Microsoft.VisualBasic
Imports System.Web
Imports RendaVik.MachPanel.Utility

''' <summary>
''' Runs a page script method inside a Try so that any exception reaches the browser only as a
''' masked error object. String, String() and IList(Of String) arguments pass through
''' Utility.Sanitize first; other argument types are handed over as given.
''' </summary>
Public Class InPageScriptMethodExecutor

    ' Execute with no parameters and a return type of T
    Public Shared Function Execute(Of T)(ByVal method As Func(Of T)) As Object
        ' Returns Object so that either the method's result or the error object from
        ' HandleException can be returned.
        Try
            ' With no arguments there is nothing to sanitise; only exceptions are handled.
            Dim result As T = method()
            Return result
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with one parameter (T1) and return type TOut
    Public Shared Function Execute(Of T1, TOut)(ByVal method As Func(Of T1, TOut), ByVal arg As T1) As Object
        Try
            ' Sanitize each argument based on its type
            Dim sanitizedArg As T1 = SanitizeArg(arg)
            ' The method receives the sanitised value; the caller's own variable is not
            ' reassigned.
            Dim result As TOut = method(sanitizedArg)
            ' A result of Nothing is returned as Nothing, not as an error object.
            Return result
        Catch ex As Exception
            ' Covers the method call and a value that SanitizeArg could not sanitise.
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with two parameters (T1, T2) and return type TOut
    Public Shared Function Execute(Of T1, T2, TOut)(ByVal method As Func(Of T1, T2, TOut), ByVal arg1 As T1, ByVal arg2 As T2) As Object
        ' Returns Object, like the one-argument form, so that the error object can be returned.
        Try
            ' Arguments are sanitised one by one in order; a value that fails to sanitise ends the
            ' call with the error object.
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim res = method(sanitizedArg1, sanitizedArg2)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with three parameters (T1, T2, T3) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, TOut)(ByVal method As Func(Of T1, T2, T3, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3) As Object
        ' Same pattern as the two-argument overload: sanitise every argument, call the method, and
        ' map any exception through HandleException.
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with four parameters (T1, T2, T3, T4) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, TOut)(ByVal method As Func(Of T1, T2, T3, T4, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with five parameters (T1, T2, T3, T4, T5) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with six parameters (T1, T2, T3, T4, T5, T6) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with seven parameters (T1, T2, T3, T4, T5, T6, T7) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with eight parameters (T1, T2, T3, T4, T5, T6, T7, T8) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with nine parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with ten parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with eleven parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10, ByVal arg11 As T11) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim sanitizedArg11 As T11 = SanitizeArg(arg11)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10, sanitizedArg11)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with twelve parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10, ByVal arg11 As T11, ByVal arg12 As T12) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim sanitizedArg11 As T11 = SanitizeArg(arg11)
            Dim sanitizedArg12 As T12 = SanitizeArg(arg12)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10, sanitizedArg11, sanitizedArg12)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with thirteen parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10, ByVal arg11 As T11, ByVal arg12 As T12, ByVal arg13 As T13) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim sanitizedArg11 As T11 = SanitizeArg(arg11)
            Dim sanitizedArg12 As T12 = SanitizeArg(arg12)
            Dim sanitizedArg13 As T13 = SanitizeArg(arg13)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10, sanitizedArg11, sanitizedArg12, sanitizedArg13)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with fourteen parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10, ByVal arg11 As T11, ByVal arg12 As T12, ByVal arg13 As T13, ByVal arg14 As T14) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim sanitizedArg11 As T11 = SanitizeArg(arg11)
            Dim sanitizedArg12 As T12 = SanitizeArg(arg12)
            Dim sanitizedArg13 As T13 = SanitizeArg(arg13)
            Dim sanitizedArg14 As T14 = SanitizeArg(arg14)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10, sanitizedArg11, sanitizedArg12, sanitizedArg13, sanitizedArg14)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute method with fifteen parameters (T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15) and return type TOut
    Public Shared Function Execute(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15, TOut)(ByVal method As Func(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15, TOut), ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3, ByVal arg4 As T4, ByVal arg5 As T5, ByVal arg6 As T6, ByVal arg7 As T7, ByVal arg8 As T8, ByVal arg9 As T9, ByVal arg10 As T10, ByVal arg11 As T11, ByVal arg12 As T12, ByVal arg13 As T13, ByVal arg14 As T14, ByVal arg15 As T15) As Object
        Try
            Dim sanitizedArg1 As T1 = SanitizeArg(arg1)
            Dim sanitizedArg2 As T2 = SanitizeArg(arg2)
            Dim sanitizedArg3 As T3 = SanitizeArg(arg3)
            Dim sanitizedArg4 As T4 = SanitizeArg(arg4)
            Dim sanitizedArg5 As T5 = SanitizeArg(arg5)
            Dim sanitizedArg6 As T6 = SanitizeArg(arg6)
            Dim sanitizedArg7 As T7 = SanitizeArg(arg7)
            Dim sanitizedArg8 As T8 = SanitizeArg(arg8)
            Dim sanitizedArg9 As T9 = SanitizeArg(arg9)
            Dim sanitizedArg10 As T10 = SanitizeArg(arg10)
            Dim sanitizedArg11 As T11 = SanitizeArg(arg11)
            Dim sanitizedArg12 As T12 = SanitizeArg(arg12)
            Dim sanitizedArg13 As T13 = SanitizeArg(arg13)
            Dim sanitizedArg14 As T14 = SanitizeArg(arg14)
            Dim sanitizedArg15 As T15 = SanitizeArg(arg15)
            Dim res = method(sanitizedArg1, sanitizedArg2, sanitizedArg3, sanitizedArg4, sanitizedArg5, sanitizedArg6, sanitizedArg7, sanitizedArg8, sanitizedArg9, sanitizedArg10, sanitizedArg11, sanitizedArg12, sanitizedArg13, sanitizedArg14, sanitizedArg15)
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Execute a method with a variable number of parameters (e.g., string input)
    Public Shared Function Execute(Of T)(ByVal method As Func(Of Object(), T), ByVal ParamArray parameters As Object()) As Object
        Try
            ' A new list is built, so the caller's parameters array is never changed.
            Dim args As New List(Of Object)
            ' parameters is Nothing only when Nothing is passed explicitly; the method then
            ' receives an empty array.
            If parameters IsNot Nothing Then
                For Each param As Object In parameters
                    ' SanitizeArg goes by the declared type, so each value is passed under its own.
                    If TypeOf param Is String Then
                        args.Add(SanitizeArg(DirectCast(param, String)))
                    ElseIf TypeOf param Is String() Then
                        args.Add(SanitizeArg(DirectCast(param, String())))
                    ElseIf TypeOf param Is IList(Of String) Then
                        args.Add(SanitizeArg(DirectCast(param, IList(Of String))))
                    Else
                        args.Add(SanitizeArg(param))
                    End If
                Next
            End If

            ' The method receives the values in the order they were given.
            Dim res = method(args.ToArray())
            Return res
        Catch ex As Exception
            Return HandleException(ex)
        End Try
    End Function

    ' Handle exception and return safe error response
    Private Shared Function HandleException(ByVal ex As Exception) As Object
        ' success is always False and code always an empty string. Only ex.Message goes to
        ' masking; the stack trace and inner exceptions are not included.
        LogException(ex)
        Return New With {.success = False, .message = Utility.GetMaskedErrorMessage(ex.Message), .code = ""}
    End Function

    ' Sanitize Argument
    Private Shared Function SanitizeArg(Of T)(ByVal arg As T) As T
        ' Branches are chosen from the declared type T, not the runtime type of arg. Types not
        ' listed below come back as passed.
        Dim sanitizedArg = arg ' Start with the original argument
        ' A failure below is raised to the caller, unless the argument is Nothing.
        Try

            ' Handle string type argument (sanitize inputs)
            If GetType(T) Is GetType(String) Then
                ' The cast goes through Object because T has no constraint linking it to String.
                Dim strArg As String = DirectCast(CObj(arg), String)
                strArg = SanitizeInput(strArg)
                ' Re-assign the sanitized argument
                sanitizedArg = DirectCast(CObj(strArg), T)
                ' Handle string array type argument (sanitize array elements)
            ElseIf GetType(T) Is GetType(String()) Then
                ' A Nothing array makes the For Each throw; the Catch then returns Nothing
                ' unchanged.
                Dim strArray As String() = DirectCast(CObj(arg), String())
                ' Results go into a new array, so the caller's array keeps its original text.
                Dim sanitizedArray As New List(Of String)()
                For Each str As String In strArray
                    sanitizedArray.Add(SanitizeInput(str))
                Next

                ' Re-assign the sanitized array
                sanitizedArg = DirectCast(CObj(sanitizedArray.ToArray()), T)
                ' Handle List(Of String) type argument (sanitize list elements)
            ElseIf GetType(IList(Of String)).IsAssignableFrom(GetType(T)) Then
                ' Taken for IList(Of String) and any declared type that implements it, such as
                ' List(Of String).
                Dim strList As IList(Of String) = DirectCast(CObj(arg), IList(Of String))
                ' The new list is cast back to T. This holds when T is List(Of String) or IList(Of
                ' String); for other list types the cast fails and the error is raised.
                Dim sanitizedList As New List(Of String)()
                For Each str As String In strList
                    sanitizedList.Add(SanitizeInput(str))
                Next
                ' Re-assign the sanitized list
                sanitizedArg = DirectCast(CObj(sanitizedList), T)

            End If


        Catch
            ' A Nothing argument comes back as Nothing; no other value is handed on unsanitised.
            If arg IsNot Nothing Then Throw
        End Try

        ' Return the sanitized argument
        Return sanitizedArg
    End Function


    ' Sanitize Input (escaping dangerous characters)
    Private Shared Function SanitizeInput(ByVal input As String) As String
        ' All string sanitising goes through this one call, so a change to Utility.Sanitize
        ' changes the input of every script method.
        Return Utility.Sanitize(input)
    End Function

    ' Sanitize Output (encoding for safe rendering, although it's better done in the method)
    Private Shared Function SanitizeOutput(ByVal output As String) As String
        Return HttpUtility.HtmlAttributeEncode(output)
    End Function

    ' Handle logging of specific error types
    Private Shared Sub LogException(ByVal ex As Exception)
        If Utility.IsExtendedLoggingEnabled Then
            Dim LogPath = Utility.GetLogFolder()
            Dim eventName As String = "ScriptMethodExecutionError"
            Dim LogFileName As String = LogPath & eventName & Date.Now.Date.ToString("_dd-MM-yyyy") & ".log"
            Utility.LogEvent(LogFileName, "InPageScriptMethodExecutor", Utility.GetErrorDetails(ex), True)
        End If
    End Sub
End Class
