' Saves and loads a settings object as DataContract XML, using the runtime type so derived
' settings classes round-trip with their own members. Read returns a new object rather than
' filling in this one.
Imports System.IO
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core

Namespace Core

    <DataContract(Name:="SettingsBase")>
    Public Class SettingsBase
        Implements ISettingsBase

        Public Overridable Sub Save(ByVal saveFile As FileInfo) Implements ISettingsBase.Save

            Try

                ' Creates any missing folders on the path first, since File.Open cannot create
                ' them.
                If Not Directory.Exists(saveFile.DirectoryName) Then
                    Directory.CreateDirectory(saveFile.DirectoryName)
                End If

                Dim serializer As DataContractSerializer = New DataContractSerializer((Me.GetType()))

                ' FileMode.Create truncates an existing file, so a shorter save leaves no old
                ' bytes behind.
                Using fileStream As FileStream = File.Open(saveFile.FullName, FileMode.Create)
                    serializer.WriteObject(fileStream, Me)
                End Using

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        Public Function Read(ByVal readFile As FileInfo) As Object Implements ISettingsBase.Read
            Try

                ' A missing file gives Nothing instead of throwing, so callers must check for
                ' Nothing.
                If Not File.Exists(readFile.FullName) Then
                    Return Nothing
                Else

                    Dim serializer As DataContractSerializer = New DataContractSerializer((Me.GetType()))

                    Using fileStream As FileStream = File.Open(readFile.FullName, FileMode.Open)
                        Return serializer.ReadObject(fileStream)
                    End Using

                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class

End Namespace
