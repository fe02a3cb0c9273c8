Imports System.Resources

Public Class ResCode

    ''' <summary>
    ''' Returns "" when the identifier is empty or not in the resource set, the assembly name
    ''' cannot be read or the resource set cannot be opened.
    ''' </summary>
    Friend Shared Function GetSQLStatement(sIdentifier As String, ParamArray sValues As String()) As String
        ' Pass in the Value name as it appears in the resx file
        ' pass in a comma separated list of replacement values

        If String.IsNullOrEmpty(sIdentifier) Then Return ""

        Dim sSQLStatement As String
        Dim sAppName As String = ""

        Try
            sAppName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
            ' The assembly name string starts "Name, Version=...", so only the part before the
            ' first comma is kept.
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception
            ' do nothing
        End Try

        If String.IsNullOrEmpty(sAppName) Then Return ""

        Dim resourceMan As System.Resources.ResourceManager
        Try
            resourceMan = New ResourceManager(sAppName & ".SQL", System.Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            Return ""
        End Try

        Try
            sSQLStatement = resourceMan.GetString(sIdentifier)
        Catch ex As Exception
            Return ""
        End Try
        If sSQLStatement Is Nothing Then Return ""

        Dim nParams As Integer = sValues.Length
        Dim nValue As Integer
        Dim sValue As String
        Dim sOrdinal As String
        ' Value n fills "%nn", so sValues(0) replaces %01 and the twelfth value replaces %12. Only
        ' two digits are kept, so at most 99 values map distinctly.
        For nValue = nParams To 1 Step -1
            sValue = sValues(nValue - 1)
            If String.IsNullOrEmpty(sValue) Then sValue = ""
            ' Quotes are doubled so a value fits inside a SQL string literal: O'Brien becomes
            ' O''Brien.
            sValue = sValue.Replace("'", "''")
            sOrdinal = Right("00" & nValue.ToString, 2)
            sSQLStatement = sSQLStatement.Replace("%" & sOrdinal, sValue)
        Next

        Return sSQLStatement
    End Function

End Class
