Imports System.IO

''' <summary>
''' A folder for temporary files, removed on Dispose.
''' </summary>
Public Class TempDirectory
  Implements IDisposable

  ''' <summary>
  ''' The folder pName under pParent, or under the system temp folder when pParent is Nothing.
  ''' </summary>
  Public Sub New(pParent As String, pName As String)
    _path = IO.Path.Combine(If(pParent, IO.Path.GetTempPath()), pName)
    Directory.CreateDirectory(_path)
  End Sub

  Public ReadOnly Property Path As String
    Get
      Return _path
    End Get
  End Property

  Public ReadOnly Property IsEmpty As Boolean
    Get
      Return Not Directory.EnumerateFileSystemEntries(_path).Any()
    End Get
  End Property

  ''' <summary>
  ''' A file name in the folder that is not in use yet, e.g. "PrintHtml1.htm"; pExtension may come
  ''' with or without its dot.
  ''' </summary>
  Public Function GetTempFilename(pPrefix As String, pExtension As String) As String
    Dim lIndex As Integer = 0
    Dim lFile As String
    Do
      lIndex += 1
      lFile = IO.Path.Combine(_path, $"{pPrefix}{lIndex}.{pExtension.TrimStart("."c)}")
    Loop While File.Exists(lFile)
    Return lFile
  End Function

  ''' <summary>
  ''' Deletes what it can; entries still in use stay, and IsEmpty tells.
  ''' </summary>
  Public Sub DeleteContents()
    For Each lEntry As String In Directory.GetFileSystemEntries(_path)
      Try
        If Directory.Exists(lEntry) Then Directory.Delete(lEntry, True) Else File.Delete(lEntry)
      Catch ex As Exception
      End Try
    Next
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      Directory.Delete(_path, True)
    Catch ex As Exception
    End Try
  End Sub

  Private _path As String

End Class
