' Marked with RunInstaller so install tools run it, the class sets a custom log name on the first
' EventLogInstaller found in its nested installer tree, located by a depth-first recursive search.
Imports System.ComponentModel

<RunInstaller(True)> Public Class KHBlobUploaderInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Create the Event Log using the correct name

        Dim eventLogInstaller As System.Diagnostics.EventLogInstaller = FindInstaller(Me.Installers)

        ' If no EventLogInstaller exists anywhere in the tree, the log name stays unchanged.
        If Not eventLogInstaller Is Nothing Then
            eventLogInstaller.Log = "KHBlobUploaderServiceLog"
        End If


    End Sub

    Private Function FindInstaller(ByRef installers As System.Configuration.Install.InstallerCollection) As System.Diagnostics.EventLogInstaller

        If installers Is Nothing Then
            Return Nothing
        Else

        For Each installer As System.Configuration.Install.Installer In installers

            Dim evt As System.Diagnostics.EventLogInstaller = Nothing

            Try
                evt = TryCast(installer, System.Diagnostics.EventLogInstaller)
            Catch ex As Exception

            End Try

            If Not evt Is Nothing Then
                Return evt
            End If

            ' Each child's own Installers are searched before the next sibling, so the first match
            ' in depth-first order wins.
            Dim instl As System.Diagnostics.EventLogInstaller = FindInstaller(installer.Installers)

            If Not instl Is Nothing Then
                Return instl
            End If

        Next

        End If

        Return Nothing
    End Function

End Class
