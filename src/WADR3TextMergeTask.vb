' Gathers every file matching one or more patterns under a directory tree and asks WADBITEXT to
' extract texts from each. It then rewrites, through WADBITEXT.DocumentTextReplace, only the files
' whose extraction returned True, either in place or under a target directory that mirrors the
' source layout. The steps must run in order: CollectFiles fills FullFileList,
' ExtractTranslationRequest narrows it into FileList, and TranslateREPLACING reads only FileList.
' FrontEndDirectoryFN, set by CollectFiles, is the root cut from each path when a target directory
' is given.
Option Explicit On 
Option Strict On

Imports System.IO

''' <summary>
''' Collects files, extracts their translatable texts, and writes the files back with the texts
''' replaced. Each run queues only the files that it collected itself.
''' </summary>
Public Class WADR3TextMergeTask
    Dim mFEDirFN As String
    ''' <summary>
    ''' Holds every collected path, sorted and without duplicates after CollectFiles.
    ''' </summary>
    Dim FullFileList As ArrayList
    ''' <summary>
    ''' Holds the subset of FullFileList for which extraction returned True; only these are
    ''' rewritten.
    ''' </summary>
    Dim FileList As ArrayList
    Public PathPrefix As String

    Public Sub New(ByVal iPathPrefix As String)
        MyBase.New()
        Me.PathPrefix = iPathPrefix
        FullFileList = New ArrayList
        FileList = New ArrayList
    End Sub

    Public Function TranslateDirectory(ByVal iSrcDirFN As String, ByVal iFilters() As String, Optional ByVal iFNTargetDir As String = Nothing) As Integer
        CollectFiles(iSrcDirFN, iFilters)
        ExtractTranslationRequest()
        Me.TranslateREPLACING(iFNTargetDir)

    End Function

    Public Function TranslateFile(ByVal iSrcFileFN As String) As Integer
        ' Both lists are replaced, so files from an earlier collection are not processed. Passing
        ' Nothing below makes the file be rewritten in place, so FrontEndDirectoryFN is not
        ' needed.
        FullFileList = New ArrayList(1)
        FileList = New ArrayList(1)
        FullFileList.Add(iSrcFileFN)
        ExtractTranslationRequest()
        Me.TranslateREPLACING(Nothing)
    End Function
    Public Property FrontEndDirectoryFN() As String
        Get
            Return mFEDirFN
        End Get
        Set(ByVal Value As String)
            mFEDirFN = Value
        End Set
    End Property
    Public Function CollectFiles(ByVal iDirFN As String, ByVal iFilters() As String) As Integer
        Me.FrontEndDirectoryFN = iDirFN
        If FullFileList IsNot Nothing Then
            FullFileList.Clear()
        End If
        For Each Filter As String In iFilters
            GetAllFiles(iDirFN, Filter, FullFileList)
        Next
        ' Sorting puts identical paths from overlapping filters next to each other, so comparing
        ' each entry with its predecessor removes all duplicates. After RemoveAt, i is decremented
        ' and then incremented, so the same index is checked again: [a,a,a,b] becomes [a,a,b],
        ' then [a,b], and the loop stops at i=2.
        FullFileList.Sort()
        Dim i As Integer = 1
        While i < FullFileList.Count
            If CType(FullFileList(i), String) = CType(FullFileList(i - 1), String) Then
                FullFileList.RemoveAt(i)
                i = i - 1
            End If
            i = i + 1
        End While

    End Function
    ''' <summary>
    ''' Adds the matching non-directory entries of iDir, then recurses into every subdirectory,
    ''' because GetDirectories is unfiltered, with the same pattern. ByRef lets a Nothing list be
    ''' replaced by a new one.
    ''' </summary>
    Private Sub GetAllFiles(ByVal iDir As String, ByVal iPattern As String, ByRef iList As ArrayList)

        If iList Is Nothing Then
            iList = New ArrayList
        End If
        Dim ldi As New DirectoryInfo(iDir)
        'get all files
        Dim CurrentDirectories As DirectoryInfo()
        Dim lFileList As FileSystemInfo()
        lFileList = ldi.GetFileSystemInfos(iPattern)
        For Each fsi As FileSystemInfo In lFileList
            ' GetFileSystemInfos can also return directories that match the pattern; these are
            ' skipped here.
            If (fsi.Attributes And FileAttributes.Directory) = 0 Then
                iList.Add(fsi.FullName)
            End If
        Next
        'get all directories
        CurrentDirectories = ldi.GetDirectories
        For Each ldi In CurrentDirectories
            GetAllFiles(ldi.FullName, iPattern, iList)
        Next

    End Sub

    Public Sub ExtractTranslationRequest()
        Dim lFN As String
        ' Cleared first so repeated calls do not add the same files twice.
        FileList.Clear()
        For Each lFN In FullFileList
            If ExtractBiText(lFN, Me.PathPrefix) Then
                FileList.Add(lFN)
            End If
        Next
    End Sub
    Private Function ExtractBiText(ByVal iFile As String, Optional ByVal iPathPrefix As String = "") As Boolean
        Return WADBITEXT.ExtractBITEXT(iFile, iPathPrefix)
    End Function
    Public Sub TranslateREPLACING(Optional ByVal iTargetDir As String = Nothing)
        Dim lFN, ldestFN As String
        For Each lFN In FileList

            If iTargetDir Is Nothing Then
                ldestFN = lFN
            Else
                ' Assumes lFN starts with FrontEndDirectoryFN. With root "C:\src", lFN
                ' "C:\src\a\b.htm" and target "D:\out", the result is "D:\out\a\b.htm". The folder
                ' is created before the file is written.
                ldestFN = iTargetDir & lFN.Substring(Me.FrontEndDirectoryFN.Length)
                Common.BExFileServices.CreatePath(Common.BExFileServices.ExtractPath(ldestFN))
            End If
            WADBITEXT.DocumentTextReplace(lFN, ldestFN, Me.PathPrefix)
        Next
    End Sub
End Class
