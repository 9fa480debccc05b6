Imports System.Text

''' <summary>
''' Public view of one section. clsIni hands these out, and its inner section type is cast to this.
''' </summary>
Public MustInherit Class clsIniSection
    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Keys() As IEnumerable(Of String)
    Public MustOverride Function ContainsKey(key As String) As Boolean
    Default Public MustOverride Property Item(key As String) As String
End Class

Partial Public NotInheritable Class clsIni
    Private Shared Function GetBytesFromPath(path As String) As Byte()
        ' If you make a new instance of the ini without passing a path, third party code may try to Load from the default path. In that case, return an empty array
        If IO.File.Exists(path) Then Return IO.File.ReadAllBytes(path)
        ' A missing file reads as no bytes, which parses to an ini with no keys.
        Return {}
    End Function

    Public Sub New(path As String)
        Me.New(path, GetBytesFromPath(path))
    End Sub

    Public Sub New(loadPath As String, savePath As String)
        ' Reads from loadPath, but Save writes to savePath.
        Me.New(savePath, GetBytesFromPath(loadPath))
    End Sub

    Public Sub New(bytes As Byte())
        ' The path stays empty, so Save throws for an ini built from bytes alone.
        Me.New("", bytes)
    End Sub

    Private Sub New(path As String, bytes As Byte())
        mPath = path

        'all lines in the file
        Dim s As String = System.Text.Encoding.Default.GetString(bytes)


        Dim lines() As String
        ' Splits on CRLF only, so a file with bare LF endings is read as one line.
        lines = Split(s, vbCrLf)
        Dim line As String
        Dim currentSection As clsIniSection = Me.DefaultSection
        For Each line In lines
            Dim trimmedline As String
            trimmedline = line.Trim
            If String.IsNullOrEmpty(trimmedline) Then
                'Skip empty lines
            ElseIf trimmedline.Chars(0) = "["c Then
                ' Drops the first and last characters whatever they are, so "[Main]" gives "Main".
                ' "[]" and a lone "[" give an empty name and are ignored.
                Dim sectionName As String = trimmedline.Substring(1, Math.Max(trimmedline.Length - 2, 0))
                If String.IsNullOrEmpty(sectionName) Then
                    'do nothing
                Else
                    ' Section creates the section when absent. A repeated header, in any letter
                    ' case, continues the same section.
                    currentSection = Me.Section(sectionName)
                End If
            Else
                'split key value pair at first = sign
                Dim equalPos As Integer
                ' The search starts at index 1, so an "=" in the first position is never taken as
                ' the separator.
                equalPos = trimmedline.IndexOf("="c, 1)
                If equalPos > 0 Then
                    Dim key As String = trimmedline.Substring(0, equalPos).Trim
                    If String.IsNullOrEmpty(key) Then
                        'do nothing
                    Else
                        Dim value As String = trimmedline.Substring(equalPos + 1, trimmedline.Length - equalPos - 1).Trim
                        ' "Key=" with no value is dropped, so empty values do not survive a load.
                        If String.IsNullOrEmpty(value) Then
                            'do nothing
                        Else
                            currentSection(key) = value
                        End If
                    End If
                End If
            End If
        Next
        ' Taken after parsing, so IsDirty compares live sections against the file as read.
        LoadOriginals()
    End Sub

    Private Sub LoadOriginals()
        mOriginalSections = New Dictionary(Of String, clsIniSectionInner)(StringComparer.InvariantCultureIgnoreCase)
        For Each both As KeyValuePair(Of String, clsIniSectionInner) In mSections
            Dim section As clsIniSectionInner = both.Value.Clone
            mOriginalSections.Add(both.Key, section)
        Next
        mOriginalDefaultSection = mDefaultSection.Clone
    End Sub

    Private ReadOnly mPath As String = ""

    ''' <summary>
    ''' The sections by name, which do not contain the default section
    ''' </summary>
    Private mSections As New Dictionary(Of String, clsIniSectionInner)(StringComparer.InvariantCultureIgnoreCase)

    Private mDefaultSection As New clsIniSectionInner("")

    ''' <summary>
    ''' Default indexer, so ini("Name") only tests for a section and never creates one, unlike
    ''' Section.
    ''' </summary>
    Default Public ReadOnly Property HasSection(sectionName As String) As Boolean
        Get
            Return mSections.ContainsKey(sectionName)
        End Get
    End Property

    Public ReadOnly Property DefaultSection() As clsIniSection
        Get
            Return mDefaultSection
        End Get
    End Property

    Public ReadOnly Property Sections() As IEnumerable(Of clsIniSection)
        Get
            Return From section As clsIniSectionInner In mSections.Values _
            Select CType(section, clsIniSection)
        End Get
    End Property

    Public ReadOnly Property Section(sectionName As String) As clsIniSection
        Get
            If String.IsNullOrEmpty(sectionName) Then
                Throw New clsAssert("clsIni Section property: A section name must be provided.")
            End If

            ' Looking up a missing section adds an empty one. Empty sections are skipped by
            ' IsDirty and never written, so a lookup alone does not dirty or change the file.
            If Not HasSection(sectionName) Then
                Dim newSection As New clsIniSectionInner(sectionName)
                mSections.Add(sectionName, newSection)
                Return newSection
            Else
                Return mSections(sectionName)
            End If
        End Get
    End Property

    Private mOriginalSections As Dictionary(Of String, clsIniSectionInner)
    Private mOriginalDefaultSection As clsIniSectionInner


    Public ReadOnly Property IsDirty() As Boolean
        Get
            'Step 1. Filter out empty sections from mSections, calling the result collapsedSections
            Dim collapsedSections As New Dictionary(Of String, clsIniSectionInner)(StringComparer.InvariantCultureIgnoreCase)
            For Each both As KeyValuePair(Of String, clsIniSectionInner) In mSections
                ' Empty sections are left out because Section creates them on lookup and GetText
                ' never writes them.
                If both.Value.Keys.Any Then
                    collapsedSections.Add(both.Key, both.Value)
                End If
            Next

            'Step 2. If the collapsed section has a different section count to the original section count...
            If mOriginalSections.Keys.Count <> collapsedSections.Keys.Count Then
                'Then it's dirty
                Return True
            Else
                'Else, if there are any sections which
                '   (1) don't exist in the collapsed any more, or
                '   (2) have a different value
                'Then it's dirty
                For Each sectionName As String In mOriginalSections.Keys
                    If Not collapsedSections.ContainsKey(sectionName) Then
                        Return True
                    End If
                    If Not mOriginalSections.Item(sectionName).DictionaryEquals(collapsedSections.Item(sectionName)) Then
                        Return True
                    End If
                Next

                'Step 3. Else, if the default section has changed, it's dirty
                If Not mOriginalDefaultSection.DictionaryEquals(mDefaultSection) Then
                    Return True
                End If

                'Step 4. Otherwise it's not dirty
                Return False
            End If
        End Get
    End Property

    Public Sub Save()
        If String.IsNullOrEmpty(mPath) Then Throw New clsAssert("Cannot save. No path was specified.")
        ' Writes only when content differs from the snapshot, then re-snapshots so an unchanged
        ' second Save does not write.
        If IsDirty() Then
            IO.File.WriteAllBytes(mPath, ToBytes())
            LoadOriginals()
        End If
    End Sub

    Public Function ToBytes() As Byte()
        Return System.Text.Encoding.Default.GetBytes(GetText)
    End Function

    Private Function GetText() As String
        Dim sb As StringBuilder = New StringBuilder(512)

        ' The default section goes first with no header, so on reload its keys land in
        ' DefaultSection.
        AddSectionTextToBuffer(sb, String.Empty, mDefaultSection)

        For Each both As KeyValuePair(Of String, clsIniSectionInner) In mSections
            AddSectionTextToBuffer(sb, both.Key, both.Value)
        Next

        Return sb.ToString
    End Function


    Private Function AddSectionTextToBuffer(buffer As StringBuilder, sectionName As String, section As clsIniSectionInner) As Boolean
        'Skip empty sections
        If Not section.Keys.Any Then Return False

        'Section separator: a section after text already in the buffer needs a vbcrlf to separate it
        If buffer.Length > 0 Then
            buffer.Append(vbCrLf)
        End If

        'Section name
        If Not String.IsNullOrEmpty(sectionName) Then
            buffer.Append("["c)
            buffer.Append(sectionName)
            buffer.Append("]"c)
            buffer.Append(vbCrLf)
        End If


        For Each key As String In section.Keys
            buffer.Append(key)
            buffer.Append("="c)
            buffer.Append(section.Item(key))
            buffer.Append(vbCrLf)
        Next

        Return True
    End Function

End Class
