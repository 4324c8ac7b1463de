' Rewrites an HTML string in a single character-by-character pass over a StringBuilder. The pass
' drops chosen elements, attributes and comments, removes line breaks outside quoted values, and
' collapses repeated spaces. A ParserState machine tracks whether the scan is in text, a tag, a
' quoted attribute value, a comment or a script body. At each tag's ">" the name is pushed onto or
' popped from a fixed-size stack, so a closing tag can cut its whole element back to the opening
' "<". The shared fields set through the Set* methods and properties apply to every later call in
' the process. CleanAttributes and CutText edit the builder in place, and the scan position is
' moved to match.
Imports System.Text
Imports System.Collections.Generic

Public NotInheritable Class HtmlCleaner

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tags treated as having no closing partner: reaching the "&gt;" of one pushes nothing onto
    ''' the stack. All the sets here compare names case-insensitively.
    ''' </summary>
    Private Shared _SingleTags As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"meta", "link", "base", "br", "hr", "img", "input", "wbr", "col"}

    ''' <summary>
    ''' Tags allowed to go unclosed. A repeated opening of the same tag at the stack top replaces
    ''' that entry instead of nesting. A mismatched closing tag may pop these entries first.
    ''' </summary>
    Private Shared _AutoCorrectedTags As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"li", "p", "a"}

    ''' <summary>
    ''' A line feed is inserted before these tags unless one is already there. "/body" and "/html"
    ''' appear because the name checked for this includes the slash of a closing tag.
    ''' </summary>
    Private Shared _NewLineTags As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "hr", "table", "tr", "th", "td", "ol", "ul", "li", "form", "head", "meta", "title", "body", "/body", "/html"}

    ''' <summary>
    ''' When true, comments are deleted; when false they are only skipped over.
    ''' </summary>
    Private Shared _CutComments As Boolean = True

    ''' <summary>
    ''' When true, a meta tag containing http-equiv="content-type" survives even though "meta" is in
    ''' the cut list.
    ''' </summary>
    Private Shared _KeepContentTypeTag As Boolean = True

    ''' <summary>
    ''' Space-separated lists used by the one-argument GetPageHtml; the SetCut* methods replace them
    ''' whole.
    ''' </summary>
    Private Shared DefaultTagsToCut As String = "script noscript style link meta iframe"
    Private Shared DefaultIDsToCut As String = ""
    Private Shared DefaultAttributesToCut As String = "style onload onmousedown bgcolor"

    ''' <summary>
    ''' Replaces the collection's contents with the space-separated words of tags; null or empty
    ''' leaves it empty. Duplicates collapse in the HashSet targets but stay in the List used for
    ''' attributes.
    ''' </summary>
    Private Shared Sub SetTags(tags As String, dic As ICollection(Of String))
        dic.Clear()

        If String.IsNullOrEmpty(tags) Then
            Return
        End If

        For Each tag In tags.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            dic.Add(tag)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the set rather than adding to it, and the change is seen by every later GetPageHtml
    ''' call.
    ''' </summary>
    Public Shared Sub SetSingleTags(tags As String)
        SetTags(tags, _SingleTags)
    End Sub

    ''' <summary>
    ''' Returns the live set, so callers can also edit it directly.
    ''' </summary>
    Public Shared ReadOnly Property SingleTags As ISet(Of String)
        Get
            Return _SingleTags
        End Get
    End Property

    Public Shared Sub SetAutoCorrectedTags(tags As String)
        SetTags(tags, _AutoCorrectedTags)
    End Sub

    Public Shared ReadOnly Property AutoCorrectedTags As ISet(Of String)
        Get
            Return _AutoCorrectedTags
        End Get
    End Property

    Public Shared Sub SetNewLineTags(tags As String)
        SetTags(tags, _NewLineTags)
    End Sub

    Public Shared ReadOnly Property NewLineTags As ISet(Of String)
        Get
            Return _NewLineTags
        End Get
    End Property

    Public Shared Property CutComments As Boolean
        Get
            Return _CutComments
        End Get
        Set(value As Boolean)
            _CutComments = value
        End Set
    End Property

    Public Shared Property KeepContentTypeTag As Boolean
        Get
            Return _KeepContentTypeTag
        End Get
        Set(value As Boolean)
            _KeepContentTypeTag = value
        End Set
    End Property

    Public Shared Sub SetCutTags(tags As String)
        DefaultTagsToCut = tags
    End Sub

    Public Shared Sub SetCutIDs(ids As String)
        DefaultIDsToCut = ids
    End Sub

    Public Shared Sub SetCutAttributes(attributes As String)
        DefaultAttributesToCut = attributes
    End Sub

    ''' <summary>
    ''' Reads the shared default lists as they stand at call time.
    ''' </summary>
    Public Shared Function GetPageHtml(html As String) As String
        Return GetPageHtml(html, DefaultTagsToCut, DefaultAttributesToCut, DefaultIDsToCut)
    End Function

    Public Shared Function GetPageHtml(html As String, cutTags As String, cutAttributes As String, cutIDs As String) As String
        ' Null or empty input gives Nothing rather than an empty string.
        If String.IsNullOrEmpty(html) Then
            Return Nothing
        End If

        Dim tagsToCut = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim attributesToCut As List(Of String) = New List(Of String)()
        Dim idsToCut = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        SetTags(cutTags, tagsToCut)
        SetTags(cutAttributes, attributesToCut)
        SetTags(cutIDs, idsToCut)

        ' The leading space restricts a match to an attribute name preceded by a space, so "
        ' style" is not found inside "data-style".
        For i As Integer = 0 To attributesToCut.Count - 1
            attributesToCut(i) = " " & attributesToCut(i)
        Next

        Dim sb = New StringBuilder(html)

        ' New String(size) allocates indices 0 to size. tags holds open element names, ids their
        ' id values, and indexes the position of each element's "<". Nesting to index size throws
        ' below.
        Dim size = 2000
        Dim tags = New String(size) {}
        Dim ids = New String(size) {}
        Dim indexes = New Integer(size) {}

        ' -1 means the stack is empty.
        Dim level As Integer = -1

        Dim tagstart As Integer = 0
        ' tagend < tagstart means the current tag's name has not ended yet; the first space or ">"
        ' sets it.
        Dim tagend As Integer = -1

        Dim commentstart As Integer = 0

        ' Set to the index just after "id=", where the opening quote sits; -1 when the last "=" in
        ' a tag was not an id.
        Dim startid As Integer = -1
        Dim equalsPosition As Integer = -1
        Dim currentID As String = Nothing

        Dim attrStringMark = """"c

        Dim position As Integer = 0

        Dim state = ParserState.IsValue
        Dim prevstate = ParserState.IsValue

        While position < sb.Length
            Dim ch = sb(position)

            If ch = " "c Then
                Select Case state
                    Case ParserState.IsTag
                        ' Inside a tag, the first space ends the tag name.
                        If tagend < tagstart Then
                            tagend = position - 1
                        End If
                End Select

                Select Case state
                    Case ParserState.IsValue, ParserState.IsTag, ParserState.IsTagString
                        ' A space right after another space is deleted, and position is not
                        ' advanced because the next character has shifted into place. For example,
                        ' "a   b" becomes "a b".
                        If position > 0 AndAlso sb(position - 1) = " " Then
                            sb.Remove(position, 1)
                            Continue While
                        End If
                End Select
            ElseIf ch = """"c OrElse ch = "'"c Then
                Select Case state
                    Case ParserState.IsTag
                        ' A quote opens an attribute value only directly after "=" or "= ".
                        ' Storing which quote opened it keeps the other kind literal inside the
                        ' value.
                        If equalsPosition = position - 1 OrElse (equalsPosition = position - 2 AndAlso sb(position - 1) = " "c) Then
                            state = ParserState.IsTagString
                            attrStringMark = sb(position)
                        End If
                    Case ParserState.IsTagString
                        If attrStringMark = sb(position) Then
                            state = ParserState.IsTag
                            ' For id="main", startid points at the opening quote, and the text
                            ' between the quotes, "main", becomes currentID.
                            If startid > 0 Then
                                currentID = sb.ToString(startid + 1, position - startid - 1)
                            End If
                        End If
                End Select
            ElseIf ch = "<"c Then
                ' Position skips over "!--". A comment start inside a script or another comment
                ' leaves the state alone; otherwise the current state is saved so "-->" can
                ' restore it.
                If position + 3 < sb.Length AndAlso sb(position + 1) = "!"c AndAlso sb(position + 2) = "-"c AndAlso sb(position + 3) = "-"c Then
                    commentstart = position
                    position += 3

                    Select Case state
                        Case ParserState.IsComment
                        Case ParserState.IsScript
                        Case Else
                            prevstate = state
                            state = ParserState.IsComment
                    End Select
                Else
                    Select Case state
                        Case ParserState.IsValue
                            state = ParserState.IsTag
                            tagstart = position
                            currentID = Nothing

                        Case ParserState.IsScript
                            ' Inside a script, only a case-insensitive "</script" begins a tag;
                            ' any other "<" is script text.
                            If position + 8 <= sb.Length AndAlso String.Equals(sb.ToString(position, 8), "</script", StringComparison.OrdinalIgnoreCase) Then
                                state = ParserState.IsTag
                                tagstart = position
                                currentID = Nothing
                            End If

                        Case ParserState.IsTag
                            ' A second "<" before ">" means the earlier one was literal text. It
                            ' is escaped and the new one starts the tag. Example: "<a <b>" becomes
                            ' "&lt;a <b>", 3 characters longer.
                            sb.Insert(tagstart + 1, "&lt;")
                            sb.Remove(tagstart, 1)
                            position += 3

                            ' The new "<" now sits at position after the insertion shifted it.
                            tagstart = position
                            currentID = Nothing
                    End Select
                End If
            ElseIf ch = ">"c Then
                Select Case state
                    Case ParserState.IsTag
                        If tagend < tagstart Then
                            ' The name ends before ">", or before "/>" in a self-closed tag such
                            ' as "<br/>".
                            tagend = position - If(sb(position - 1) = "/"c, 2, 1)
                        End If

                        Dim tagName As String

                        ' For "</div>" at index 0, tagend is 4 and ToString(2, 3) gives "div".
                        If sb(tagstart + 1) = "/"c Then
                            tagName = sb.ToString(tagstart + 2, tagend - tagstart - 1).Trim()
                        Else
                            tagName = sb.ToString(tagstart + 1, tagend - tagstart).Trim()
                        End If

                        ' Inserting the line feed shifts the tag right by one, so tagstart and
                        ' position both advance.
                        If tagstart > 1 AndAlso NewLineTags.Contains(sb.ToString(tagstart + 1, tagend - tagstart).Trim()) AndAlso sb(tagstart - 1) <> ControlChars.Lf Then
                            sb.Insert(tagstart, ControlChars.Lf)
                            tagstart += 1
                            position += 1
                        End If

                        ' CleanAttributes may shorten the tag and updates position so it still
                        ' points at this ">".
                        CleanAttributes(attributesToCut, sb, tagstart, position)

                        state = ParserState.IsValue
                        Dim removeTagValue = True
                        ' Self-closed and single tags are only cut candidates. Closing tags pop
                        ' the stack and can then be cut. Opening tags are pushed and never cut
                        ' here.
                        If sb(position - 1) = "/"c Then
                            'single tag - do nothing
                        ElseIf SingleTags.Contains(tagName) Then
                            'single tag - do nothing
                        ElseIf sb(tagstart + 1) = "/"c Then
                            If level < 0 Then Throw New InvalidOperationException("HtmlCleaner: closing tag without an opening tag: " & tagName)
                            Dim diagnostic = New StringBuilder()
                            ' On a mismatch, the stack is dumped for the error message, then
                            ' auto-corrected entries are popped. Example: with html, body, ul, li
                            ' open, "</ul>" pops li and matches ul. The two bottom entries are
                            ' never popped this way.
                            If Not String.Equals(tags(level), tagName, StringComparison.OrdinalIgnoreCase) Then
                                diagnostic.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0,-10} {1}", "Tag stack:", "Start")
                                diagnostic.AppendLine()
                                For j As Integer = 0 To level
                                    diagnostic.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0,-10} {1}", tags(j), indexes(j))
                                    diagnostic.AppendLine()
                                Next
                                diagnostic.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "Current closing tag: {0}", tagName)
                                diagnostic.AppendLine()
                                diagnostic.AppendLine("Bug text:")
                                diagnostic.AppendLine(sb.ToString(indexes(level), position - indexes(level) + 1))

                                Do While level > 1
                                    If AutoCorrectedTags.Contains(tags(level)) Then
                                        level -= 1

                                        If String.Equals(tags(level), tagName, StringComparison.OrdinalIgnoreCase) Then
                                            Exit Do
                                        End If
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If

                            ' Still mismatched, so the method throws. The message includes the
                            ' text from the open element's "<" through this ">".
                            If Not String.Equals(tags(level), tagName, StringComparison.OrdinalIgnoreCase) Then
                                diagnostic.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "HtmlCleaner level tags are not equal: {0} {1}", tags(level), tagName)
                                diagnostic.AppendLine()
                                Throw New InvalidOperationException(diagnostic.ToString())
                            End If

                            ' Moving tagstart back to the matching opening "<" makes the cut below
                            ' span the whole element. The element's own id is used for the id
                            ' check.
                            tagstart = indexes(level)
                            currentID = ids(level)
                            level -= 1
                        Else
                            removeTagValue = False

                            ' The script body is skipped as text until "</script".
                            If String.Equals(tagName, "script", StringComparison.OrdinalIgnoreCase) Then
                                state = ParserState.IsScript
                            End If

                            ' For example, in "<li>a<li>b" below at least two other open tags, the
                            ' second li overwrites the stack top instead of nesting.
                            If level > 1 AndAlso String.Equals(tagName, tags(level), StringComparison.OrdinalIgnoreCase) AndAlso AutoCorrectedTags.Contains(tagName) Then
                                'closing tag. do nothing
                            Else
                                level += 1
                            End If

                            If level >= size Then
                                Throw New InvalidOperationException(String.Format(System.Globalization.CultureInfo.InvariantCulture, "HtmlCleaner: tag level > {0}", size))
                            End If

                            tags(level) = tagName
                            ids(level) = currentID
                            indexes(level) = tagstart
                        End If

                        If removeTagValue Then
                            ' Cuts when the name is in the cut list, unless it is a content-type
                            ' meta kept by KeepContentTypeTag, or when the element's id is listed.
                            ' IndexOf is compared with <= 0 because the tag text starts with "<",
                            ' so a match cannot be at index 0.
                            If _
                                tagsToCut.Contains(tagName) _
                                AndAlso (Not KeepContentTypeTag OrElse Not String.Equals(tagName, "meta", StringComparison.OrdinalIgnoreCase) OrElse
                                 sb.ToString(tagstart, position - tagstart + 1).IndexOf("http-equiv=""content-type", StringComparison.OrdinalIgnoreCase) <= 0) _
                                OrElse
                                (
                                    (Not String.IsNullOrEmpty(currentID)) AndAlso idsToCut.Contains(currentID)
                                ) Then
                                CutText(sb, tagstart, position)
                                ' The loop's increment resumes the scan at whatever character now
                                ' occupies tagstart.
                                position = tagstart - 1
                            End If
                        End If

                        ' Resetting tagend lets the next tag find where its name ends afresh.
                        tagend = -1

                    Case ParserState.IsComment
                        ' A comment ends only at "-->". When comments are kept, the text stays and
                        ' scanning simply continues.
                        If sb(position - 1) = "-"c AndAlso sb(position - 2) = "-"c Then
                            If CutComments Then
                                CutText(sb, commentstart, position)
                                position = commentstart - 1
                            End If

                            state = prevstate
                        End If
                    Case ParserState.IsScript
                        'do nothing
                End Select
            ElseIf ch = "="c Then
                ' Every "=" is recorded in any state, for the quote check above. Inside a tag, a
                ' lowercase "id=" preceded by whitespace marks where an id value begins.
                equalsPosition = position
                Select Case state
                    Case ParserState.IsTag
                        If sb(position - 2) = "i"c AndAlso sb(position - 1) = "d"c AndAlso Char.IsWhiteSpace(sb(position - 3)) Then
                            startid = position + 1
                        Else
                            startid = -1
                        End If
                End Select
            ElseIf ch = ControlChars.Lf OrElse ch = ControlChars.Cr Then
                ' CR and LF are deleted in text and tags but kept inside quoted values, comments
                ' and scripts.
                Select Case state
                    Case ParserState.IsTag, ParserState.IsValue
                        sb.Remove(position, 1)
                        Continue While
                End Select
            End If

            position += 1
        End While

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' For each attribute name, the first occurrence and its value are removed from the tag,
    ''' position is reduced by the removed length, and the tag text is re-read. A tag with no space
    ''' has no attributes and returns at once.
    ''' </summary>
    Private Shared Sub CleanAttributes(attributes As IList(Of String), sb As StringBuilder, tagstart As Integer, ByRef position As Integer)
        Dim currentTagValue As String = sb.ToString().Substring(tagstart, position - tagstart + 1)

        If currentTagValue.IndexOf(" "c) < 0 Then
            Return
        End If

        Dim start As Integer, [end] As Integer, attrStart As Integer
        Dim attrStringMark As Char

        For Each attributetocut As String In attributes
            ' Only the first occurrence of each name is handled, and the match is ordinal, so it
            ' is case-sensitive.
            start = currentTagValue.IndexOf(attributetocut, StringComparison.Ordinal)
            If start >= 0 Then
                attrStart = currentTagValue.IndexOfAny(New [Char]() {""""c, "'"c}, start)

                ' Example: in `<td style="x">`, " style" is at 3 and the quote at 10, with "="
                ' between them. The end quote is at 12, so indexes 3 to 12 are cut, leaving
                ' "<td>", and position drops by 10.
                If attrStart > 0 AndAlso currentTagValue.Substring(start + attributetocut.Length, attrStart - start - attributetocut.Length).Trim() = "=" Then
                    attrStringMark = currentTagValue(attrStart)
                    [end] = currentTagValue.IndexOf(attrStringMark, attrStart + 1)
                ElseIf attrStart < 0 OrElse attrStart > start + attributetocut.Length + 4 Then
                    ' An unquoted value starts after the "=" and the spaces around it, and ends
                    ' before the next space or the tag's closing ">".
                    attrStart = currentTagValue.Length - currentTagValue.Substring(start + attributetocut.Length).TrimStart(" "c, "="c).Length
                    [end] = currentTagValue.IndexOfAny(New [Char]() {" "c, ">"c}, attrStart) - 1
                Else
                    ' A quote that is close by but not right after "=" leaves the attribute in
                    ' place.
                    [end] = -1
                End If

                If [end] >= 0 Then
                    CutText(sb, tagstart + start, tagstart + [end])
                    position = position - ([end] - start) - 1

                    currentTagValue = sb.ToString().Substring(tagstart, position - tagstart + 1)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the inclusive range plus any line feeds that follow it directly.
    ''' </summary>
    Private Shared Sub CutText(sb As StringBuilder, startIndex As Integer, endIndex As Integer)
        While (endIndex < sb.Length - 1 AndAlso sb(endIndex + 1) = ControlChars.Lf)
            endIndex += 1
        End While

        sb.Remove(startIndex, endIndex - startIndex + 1)
    End Sub

    ''' <summary>
    ''' In IsTagString, "&lt;" and "&gt;" are ignored, so markup characters inside quoted values do
    ''' not end the tag.
    ''' </summary>
    Private Enum ParserState
        IsValue = 0
        IsTag = 1
        IsScript = 2
        IsComment = 3
        IsTagString = 4
    End Enum

End Class
