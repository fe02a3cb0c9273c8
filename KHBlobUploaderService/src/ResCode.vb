' Fetches a named SQL text from this assembly's embedded SQL resources and fills its numbered
' placeholders with caller values. Any failure along the way yields an empty string instead of an
' exception.
Imports System.Resources

Public Class ResCode
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sIdentifier) = True Then Return ""
        Dim sAssemblyName As String = ""
        Try
            sAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            ' Keeps the simple name before the first comma of a full name such as "Name,
            ' Version=…".
            sAssemblyName = sAssemblyName.Substring(0, sAssemblyName.IndexOf(","))
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(sAssemblyName) = True Then Return ""
        Dim oRM As ResourceManager
        Try
            oRM = New ResourceManager(sAssemblyName & ".SQL", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try
        Dim sSQL As String
        Try
            sSQL = oRM.GetString(sIdentifier)
        Catch ex As Exception
            Return ""
        End Try
        ' A missing resource key gives Nothing, which is also reported as an empty string.
        If sSQL Is Nothing Then Return ""
        Dim n As Int32
        Dim sVariable, sValue As String
        For n = sValues.Length To 1 Step -1
            sValue = sValues(n - 1)
            If String.IsNullOrEmpty(sValue) = True Then sValue = ""
            sValue = sValue.Replace("'", "''")
            ' Placeholders are two-digit: the second value replaces "%02", and a value O'Neil is
            ' inserted as O''Neil.
            sVariable = Right("00" & n.ToString, 2)
            sSQL = sSQL.Replace("%" & sVariable, sValue)
        Next
        Return sSQL
    End Function
End Class
