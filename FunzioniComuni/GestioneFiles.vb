Imports System.IO

''' <summary>
''' File and folder helpers that never throw: a failure is reported as False.
''' </summary>
Public Class GestioneFiles

    Public ReadOnly Property File As New FileClass
    Public ReadOnly Property Directory As New DirectoryClass

    Public Class FileClass

        Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
            Return Not String.IsNullOrEmpty(Percorso) AndAlso IO.File.Exists(Percorso)
        End Function

        ''' <summary>
        ''' Deletes the file, read-only included. A missing file or a file in use is not an
        ''' error; the result tells whether the file is gone.
        ''' </summary>
        Public Function Delete(ByVal Percorso As String) As Boolean
            Try
                If TestaEsistenza(Percorso) Then
                    IO.File.SetAttributes(Percorso, FileAttributes.Normal)
                    IO.File.Delete(Percorso)
                End If
            Catch ex As Exception
            End Try
            Return Not TestaEsistenza(Percorso)
        End Function

        ''' <summary>
        ''' Sets creation, last write and last access time of the file to Data, by default the
        ''' creation time of the folder holding it, so the file does not show when it was written.
        ''' </summary>
        Public Function ChangeFileDates(ByVal Percorso As String, Optional ByVal Data As Date = Nothing) As Boolean
            Try
                If Not TestaEsistenza(Percorso) Then Return False
                If Data = Nothing Then Data = IO.Directory.GetCreationTime(Path.GetDirectoryName(Path.GetFullPath(Percorso)))
                IO.File.SetCreationTime(Percorso, Data)
                IO.File.SetLastWriteTime(Percorso, Data)
                IO.File.SetLastAccessTime(Percorso, Data)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    Public Class DirectoryClass

        Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
            Return Not String.IsNullOrEmpty(Percorso) AndAlso IO.Directory.Exists(Percorso)
        End Function

        ''' <summary>
        ''' Creates the folder and any missing parent. An existing folder is left as it is.
        ''' </summary>
        Public Function Create(ByVal Percorso As String) As Boolean
            Try
                If Not TestaEsistenza(Percorso) Then IO.Directory.CreateDirectory(Percorso)
            Catch ex As Exception
            End Try
            Return TestaEsistenza(Percorso)
        End Function

        ''' <summary>
        ''' Deletes the folder with all its content. A missing folder is not an error; the result
        ''' tells whether the folder is gone.
        ''' </summary>
        Public Function Delete(ByVal Percorso As String) As Boolean
            Try
                If TestaEsistenza(Percorso) Then
                    For Each f As String In IO.Directory.GetFiles(Percorso, "*", SearchOption.AllDirectories)
                        IO.File.SetAttributes(f, FileAttributes.Normal)
                    Next
                    IO.Directory.Delete(Percorso, True)
                End If
            Catch ex As Exception
            End Try
            Return Not TestaEsistenza(Percorso)
        End Function

    End Class

End Class
