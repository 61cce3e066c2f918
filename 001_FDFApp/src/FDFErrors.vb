''' <summary>
''' The error list of an FDFDoc_Class. The methods record their exceptions here instead of
''' throwing them; FDFHasErrors, FDFDocErrors and FDFDocErrorsStr read them back.
''' </summary>
Public Class FDFErrors
    Implements IDisposable

    Public Enum FDFErc As Integer
        FDFErcOK = 0
        FDFErcInternalError = 1
        FDFErcBadParameter = 2
        FDFErcFileSysErr = 3
        FDFErcBadFDF = 4
        FDFErcFieldNotFound = 5
    End Enum

    Public Structure FDFError
        Public FDFError_Type As String
        Public FDFError_Number As Integer
        Public FDFError_Module As String
        Public FDFError_Msg As String
        Public FDFError_Severity As Integer
    End Structure

    Private _Err_Array As New List(Of FDFError)

    ''' <summary>
    ''' Records one error. FDFError_Type is the name of the code and FDFError_Number its value;
    ''' Severity is the caller's level, an FDFErrorSeverity or the number of its catch point.
    ''' </summary>
    Public Sub FDFAddError(ByVal ErrorCode As FDFErc, ByVal Message As String, ByVal ModuleName As String, Optional ByVal Severity As Integer = FDFErrorSeverity.Alert)
        Dim err As New FDFError
        err.FDFError_Type = ErrorCode.ToString()
        err.FDFError_Number = CInt(ErrorCode)
        err.FDFError_Module = ModuleName
        err.FDFError_Msg = Message
        err.FDFError_Severity = Severity
        _Err_Array.Add(err)
    End Sub

    Public ReadOnly Property Err_Array() As FDFError()
        Get
            Return _Err_Array.ToArray()
        End Get
    End Property

    Public Function FDFHasErrors() As Boolean
        Return _Err_Array.Count > 0
    End Function

    Public Sub ResetErrors()
        _Err_Array.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Err_Array.Clear()
    End Sub

End Class

Public Enum FDFErrorSeverity As Integer
    Alert = 1
End Enum
