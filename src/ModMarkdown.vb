' Converts a lightweight subset of Markdown into a WPF FlowDocument. Render normalizes the source
' into lines and calls RenderBlock repeatedly; RenderBlock looks at the current line, hands off to
' a block renderer (fence, rule, heading, quote, table, list or paragraph), and returns the index
' of the first line it did not consume. Text inside a block goes through AddInlines and
' ParseInline, which scan character by character and recurse for emphasis. Quotes reuse
' RenderBlock on a scratch document and then move its blocks into a bordered Section. Colours come
' from ThemeBrush, which looks in Owner's resources first and then in the application's.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Public Module ModMarkdown

    ''' <summary>
    ''' Shared by fenced code blocks, their language labels and inline code spans.
    ''' </summary>
    Private ReadOnly MonoFont As New FontFamily("Consolas")

    ''' <summary>
    ''' 将 Markdown 源码（轻量子集）渲染为一个可在 RichTextBox 中承载的 FlowDocument
    ''' 块级：标题、代码块（围栏）、引用、无序/有序/任务列表、表格、水平分隔线
    ''' 行内：加粗、斜体、删除线、行内代码、链接（点击跳转）、图片（点击可打开原图）
    ''' 链接仅对 http/https 地址生成可点击链接；相对地址会基于 LinkBase / ImageBase 自动拼接
    ''' </summary>
    Public Function Render(Source As String, Optional LinkBase As String = "", Optional ImageBase As String = "", Optional Owner As FrameworkElement = Nothing) As FlowDocument
        ' Owner is used only for resource lookup in ThemeBrush; when it is Nothing, only
        ' application resources are searched.
        Dim Doc As New FlowDocument With {.PagePadding = New Thickness(4), .FontSize = 13, .Foreground = ThemeBrush(Owner, "ColorBrush1")}
        Dim Lines = SplitLines(Source)
        Dim Index = 0
        ' Each block renderer consumes at least the line it starts on, so the returned index
        ' always grows and the loop ends.
        While Index < Lines.Count
            Index = RenderBlock(Doc, Lines, Index, LinkBase, ImageBase, Owner)
        End While
        Return Doc
    End Function

    Private Function SplitLines(Source As String) As List(Of String)
        ' Concatenating with "" turns Nothing into an empty string. CRLF is replaced before lone
        ' CR, so a Windows line end becomes one LF and not two.
        Dim Normalized = (Source & "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        ' Input that is empty or whitespace-only is replaced by a fixed placeholder sentence, so
        ' the document always has content.
        If Normalized.Trim() = "" Then Normalized = "暂无说明。"
        ' A trailing newline leaves a final empty entry, which RenderBlock skips as a blank line.
        Return Normalized.Split(vbLf.ToCharArray).ToList
    End Function

    Private Function RenderBlock(Doc As FlowDocument, Lines As List(Of String), Index As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As Integer
        Dim Line = Lines(Index)
        ' Blank lines only separate blocks and produce nothing themselves.
        If Line.Trim() = "" Then Return Index + 1
        ' An opening fence is three or more backticks or tildes, optionally followed by one word.
        ' For "```vb", group 1 gives the fence character '`' and group 2 gives "vb". A line with
        ' two words after the marker fails the match and falls through to other block types.
        Dim FenceMatch = Regex.Match(Line, "^\s*(`{3,}|~{3,})\s*(\S*)\s*$")
        If FenceMatch.Success Then Return RenderCodeBlock(Doc, Lines, Index, FenceMatch.Groups(1).Value(0), FenceMatch.Groups(2).Value, Owner)
        ' Three or more of the same character among - * _, optionally spaced, with at most three
        ' leading spaces. This test runs before the list test, so "- - -" becomes a rule and not a
        ' list item.
        If Regex.IsMatch(Line, "^\s{0,3}([-*_])(\s*\1){2,}\s*$") Then
            '水平分隔线
            Doc.Blocks.Add(New Paragraph With {.Margin = New Thickness(0, 4, 0, 14), .FontSize = 1, .LineHeight = 1, .BorderThickness = New Thickness(0, 0, 0, 1), .BorderBrush = ThemeBrush(Owner, "ColorBrushGray5", "ColorBrushGray8")})
            Return Index + 1
        End If
        ' One to six hashes, then required whitespace; optional closing hashes are dropped. "##
        ' Title ##" gives level 2 and the text "Title", while "#Title" is not a heading.
        Dim HeadingMatch = Regex.Match(Line, "^(#{1,6})\s+(.*?)(?:\s+#+)?\s*$")
        If HeadingMatch.Success Then
            Dim Level = HeadingMatch.Groups(1).Length
            ' Levels 1 and 2 get larger spacing above and below than deeper levels.
            Dim Head As New Paragraph With {.FontSize = HeadingSize(Level), .FontWeight = FontWeights.SemiBold, .Margin = If(Level <= 2, New Thickness(0, 14, 0, 8), New Thickness(0, 12, 0, 6))}
            AddInlines(Head, HeadingMatch.Groups(2).Value, LinkBase, ImageBase, Owner)
            Doc.Blocks.Add(Head)
            Return Index + 1
        End If
        If Regex.IsMatch(Line, "^\s{0,3}>") Then Return RenderQuote(Doc, Lines, Index, LinkBase, ImageBase, Owner)
        ' A table needs a row containing a pipe followed by a delimiter row. The Index + 1 check
        ' keeps the lookahead inside the list.
        If Index + 1 < Lines.Count AndAlso IsTableRow(Line) AndAlso IsTableDelimiter(Lines(Index + 1)) Then Return RenderTable(Doc, Lines, Index, LinkBase, ImageBase, Owner)
        ' A bullet (- * +) or up to nine digits followed by "." or ")", then whitespace and a
        ' non-space character, so "-foo" stays paragraph text.
        If Regex.IsMatch(Line, "^(\s*)([-*+]|\d{1,9}[.)])\s+\S") Then Return RenderList(Doc, Lines, Index, LinkBase, ImageBase, Owner)
        '普通段落：连续的非空行合并，行尾两个空格视为换行
        Dim Buffer As New List(Of String)
        ' Consecutive lines are merged until a blank line or a line that would open another block.
        ' The Buffer.Count check makes sure the first line is always taken, so this branch always
        ' advances.
        While Index < Lines.Count
            Dim Current = Lines(Index)
            If Current.Trim() = "" OrElse (Buffer.Count > 0 AndAlso StartsNewBlock(Current, Lines, Index)) Then Exit While
            Buffer.Add(Current)
            Index += 1
        End While
        Dim Paragraph As New Paragraph With {.Margin = New Thickness(0, 0, 0, 9), .LineHeight = 22}
        For J = 0 To Buffer.Count - 1
            If J > 0 Then
                ' The previous line is checked before its trailing spaces are trimmed: two
                ' trailing spaces give a hard LineBreak, and any other line join becomes a single
                ' space.
                If Buffer(J - 1).EndsWith("  ") Then
                    Paragraph.Inlines.Add(New LineBreak)
                Else
                    Paragraph.Inlines.Add(New Run(" "))
                End If
            End If
            AddInlines(Paragraph, Buffer(J).TrimEnd, LinkBase, ImageBase, Owner)
        Next
        Doc.Blocks.Add(Paragraph)
        ' Index already points at the blank or block-starting line that stopped the loop, so the
        ' next RenderBlock call handles it.
        Return Index
    End Function

    ''' <summary>
    ''' Repeats RenderBlock's dispatch tests, so a paragraph or a lazy list continuation stops where
    ''' a new block would begin; the two must change together. For headings only the prefix is
    ''' tested, which matches the same lines as the full pattern.
    ''' </summary>
    Private Function StartsNewBlock(Line As String, Lines As List(Of String), Index As Integer) As Boolean
        If Regex.IsMatch(Line, "^\s*(`{3,}|~{3,})\s*(\S*)\s*$") Then Return True
        If Regex.IsMatch(Line, "^\s{0,3}([-*_])(\s*\1){2,}\s*$") Then Return True
        If Regex.IsMatch(Line, "^(#{1,6})\s+") Then Return True
        If Regex.IsMatch(Line, "^\s{0,3}>") Then Return True
        If Regex.IsMatch(Line, "^(\s*)([-*+]|\d{1,9}[.)])\s+\S") Then Return True
        If IsTableRow(Line) AndAlso Index + 1 < Lines.Count AndAlso IsTableDelimiter(Lines(Index + 1)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Level 6 and anything higher fall to 13, the same as the body font size set in Render.
    ''' </summary>
    Private Function HeadingSize(Level As Integer) As Double
        Select Case Level
            Case 1 : Return 24
            Case 2 : Return 20
            Case 3 : Return 17
            Case 4 : Return 15
            Case 5 : Return 14
            Case Else : Return 13
        End Select
    End Function

    Private Function RenderCodeBlock(Doc As FlowDocument, Lines As List(Of String), Index As Integer, FenceChar As Char, Language As String, Owner As FrameworkElement) As Integer
        Index += 1 '跳过开始围栏行
        Dim Body As New List(Of String)
        While Index < Lines.Count
            Dim Current = Lines(Index)
            ' The closing fence must use the same character, be at least three long, and have
            ' nothing else on the line. Its length may differ from the opener's. Without a closing
            ' fence, the block runs to the end of the source.
            If Regex.IsMatch(Current, "^\s*" & Regex.Escape(FenceChar) & "{3,}\s*$") Then Index += 1 : Exit While
            Body.Add(Current)
            Index += 1
        End While
        ' The language word, when present, becomes a small separate paragraph above the shaded
        ' code.
        If Language <> "" Then Doc.Blocks.Add(New Paragraph(New Run(Language)) With {.FontFamily = MonoFont, .FontSize = 11, .Margin = New Thickness(0, 10, 0, 0), .Foreground = ThemeBrush(Owner, "ColorBrushGray2", "ColorBrushGray3")})
        Dim CodeParagraph As New Paragraph With {.FontFamily = MonoFont, .FontSize = 12, .LineHeight = 19, .Background = ThemeBrush(Owner, "ColorBrushGray8", "ColorBrushGray7"), .Padding = New Thickness(10, 8, 10, 8), .Margin = New Thickness(0, 2, 0, 12)}
        For J = 0 To Body.Count - 1
            ' Code lines are kept verbatim with no inline parsing. An empty body still produces an
            ' empty shaded paragraph.
            If J > 0 Then CodeParagraph.Inlines.Add(New LineBreak)
            CodeParagraph.Inlines.Add(New Run(Body(J)))
        Next
        Doc.Blocks.Add(CodeParagraph)
        Return Index
    End Function

    Private Function RenderQuote(Doc As FlowDocument, Lines As List(Of String), Index As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As Integer
        Dim QuoteLines As New List(Of String)
        While Index < Lines.Count
            Dim Current = Lines(Index)
            ' Strips the ">" marker and one optional space. Remaining text that starts with ">"
            ' becomes a nested quote when the lines are rendered recursively below.
            Dim QuoteMatch = Regex.Match(Current, "^\s{0,3}>\s?(.*)$")
            If QuoteMatch.Success Then
                QuoteLines.Add(QuoteMatch.Groups(1).Value)
                Index += 1
            ElseIf Current.Trim() = "" OrElse QuoteLines.Count = 0 Then
                Exit While
            Else '引用内的懒惰续写
                QuoteLines.Add(Current)
                Index += 1
            End If
        End While
        ' Rendering into a scratch FlowDocument lets RenderBlock run unchanged on the stripped
        ' lines. Its blocks are moved out afterwards.
        Dim Inner As New FlowDocument With {.PagePadding = New Thickness(0), .FontSize = 13, .Foreground = ThemeBrush(Owner, "ColorBrushGray2", "ColorBrush1")}
        Dim IndexInner = 0
        While IndexInner < QuoteLines.Count
            IndexInner = RenderBlock(Inner, QuoteLines, IndexInner, LinkBase, ImageBase, Owner)
        End While
        Dim Section As New Section With {.Padding = New Thickness(10, 4, 0, 4), .Margin = New Thickness(0, 4, 0, 10), .BorderThickness = New Thickness(3, 0, 0, 0), .BorderBrush = ThemeBrush(Owner, "ColorBrushGray5", "ColorBrushGray8")}
        ' The blocks are snapshotted with ToList because the live collection changes during the
        ' loop. Each block is removed before it is added, since a WPF block can belong to only one
        ' parent collection.
        For Each InnerBlock In Inner.Blocks.ToList
            Inner.Blocks.Remove(InnerBlock)
            Section.Blocks.Add(InnerBlock)
        Next
        Doc.Blocks.Add(Section)
        Return Index
    End Function

#Region "表格"

    Private Function IsTableRow(Line As String) As Boolean
        ' A deliberately loose test: any non-blank line containing a pipe. The delimiter row is
        ' what actually confirms a table.
        Return Line.Contains("|") AndAlso Line.Trim().Length > 0
    End Function

    Private Function IsTableDelimiter(Line As String) As Boolean
        If Not Line.Contains("-") Then Return False
        ' Cells of dashes with optional colons, separated by pipes, with optional outer pipes.
        ' "|:--|--:|" passes, and "| a |" fails.
        Return Regex.IsMatch(Line, "^\s*\|?\s*:?-{1,}:?\s*(\|\s*:?-{1,}:?\s*)*\|?\s*$")
    End Function

    ''' <summary>
    ''' Removes one outer pipe on each side (not an escaped trailing one), splits on unescaped
    ''' pipes, and turns "\|" into a literal pipe. "| a | b\|c |" gives ["a", "b|c"].
    ''' </summary>
    Private Function SplitRow(Line As String) As List(Of String)
        Dim Text = Line.Trim()
        If Text.StartsWith("|") Then Text = Text.Substring(1)
        If Text.EndsWith("|") AndAlso Not Text.EndsWith("\|") Then Text = Text.Substring(0, Text.Length - 1)
        Dim Cells As New List(Of String)
        Dim Current As New StringBuilder
        Dim Index = 0
        While Index < Text.Length
            If Text(Index) = "\"c AndAlso Index + 1 < Text.Length AndAlso Text(Index + 1) = "|"c Then
                Current.Append("|"c)
                Index += 2
            ElseIf Text(Index) = "|"c Then
                Cells.Add(Current.ToString.Trim())
                Current.Clear()
                Index += 1
            Else
                Current.Append(Text(Index))
                Index += 1
            End If
        End While
        ' The last cell is always added, so a line without inner pipes yields exactly one cell.
        Cells.Add(Current.ToString.Trim())
        Return Cells
    End Function

    ''' <summary>
    ''' ":-:" gives centre, "--:" gives right, and anything else, including ":--", gives left.
    ''' </summary>
    Private Function ParseAligns(Delimiter As String) As List(Of TextAlignment)
        Dim Aligns As New List(Of TextAlignment)
        For Each Cell In SplitRow(Delimiter)
            Dim Mark = Cell.Trim
            Select Case True
                Case Mark.StartsWith(":") AndAlso Mark.EndsWith(":")
                    Aligns.Add(TextAlignment.Center)
                Case Mark.EndsWith(":")
                    Aligns.Add(TextAlignment.Right)
                Case Else
                    Aligns.Add(TextAlignment.Left)
            End Select
        Next
        Return Aligns
    End Function

    Private Function RenderTable(Doc As FlowDocument, Lines As List(Of String), Index As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As Integer
        Dim Headers = SplitRow(Lines(Index))
        Dim Aligns = ParseAligns(Lines(Index + 1))
        Dim Rows As New List(Of List(Of String))
        Index += 2
        ' Body rows continue only while lines contain a pipe; the first line without one ends the
        ' table.
        While Index < Lines.Count AndAlso IsTableRow(Lines(Index)) AndAlso Lines(Index).Trim() <> ""
            Rows.Add(SplitRow(Lines(Index)))
            Index += 1
        End While
        Dim Table As New Table With {.CellSpacing = 0, .Margin = New Thickness(0, 4, 0, 12)}
        ' The column count follows the header cells, with a minimum of one.
        For J = 0 To Math.Max(1, Headers.Count) - 1
            Table.Columns.Add(New TableColumn)
        Next
        Dim Group As New TableRowGroup
        Group.Rows.Add(BuildTableRow(Headers, Aligns, True, 0, LinkBase, ImageBase, Owner))
        For J = 0 To Rows.Count - 1
            Group.Rows.Add(BuildTableRow(Rows(J), Aligns, False, J + 1, LinkBase, ImageBase, Owner))
        Next
        Table.RowGroups.Add(Group)
        Doc.Blocks.Add(Table)
        Return Index
    End Function

    Private Function BuildTableRow(Cells As List(Of String), Aligns As List(Of TextAlignment), IsHeader As Boolean, RowIndex As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As TableRow
        Dim Row As New TableRow
        If IsHeader Then Row.FontWeight = FontWeights.SemiBold
        If IsHeader Then Row.Background = ThemeBrush(Owner, "ColorBrushGray7", "ColorBrushGray8")
        ' Every row gets one cell per delimiter column, with a minimum of one. Extra row cells are
        ' dropped and missing ones stay empty: with three delimiter columns, the row "a|b" leaves
        ' the third cell blank.
        For J = 0 To Math.Max(1, Aligns.Count) - 1
            Dim Paragraph As New Paragraph With {.Margin = New Thickness(0), .TextAlignment = If(J < Aligns.Count, Aligns(J), TextAlignment.Left)}
            If J < Cells.Count Then AddInlines(Paragraph, Cells(J), LinkBase, ImageBase, Owner)
            ' Each cell draws its right and bottom borders. The top border is added only on the
            ' header row and the left border only on the first column, so with CellSpacing 0 no
            ' edge is drawn twice.
            Dim Border As New Thickness(0, 0, 1, 1)
            If RowIndex = 0 Then Border.Top = 1
            If J = 0 Then Border.Left = 1
            Row.Cells.Add(New TableCell(Paragraph) With {.Padding = New Thickness(7, 4, 7, 4), .BorderThickness = Border, .BorderBrush = ThemeBrush(Owner, "ColorBrushGray5", "ColorBrushGray8")})
        Next
        Return Row
    End Function

#End Region

#Region "列表（支持多级嵌套）"

    ''' <summary>
    ''' One parsed list line. Items are first read into a flat list and then linked through Children
    ''' by BuildTree. Indent is a column width from IndentWidth.
    ''' </summary>
    Private Class MdListItem
        Public Indent As Integer
        Public Kind As String '"ul"、"ol" 或 "task"
        Public Checked As Boolean
        Public Text As String = ""
        Public Children As New List(Of MdListItem)
    End Class

    Private Function IndentWidth(Text As String) As Integer
        Dim Total = 0
        For Each Ch In Text
            ' A tab counts as four columns, so a tab followed by two spaces gives 6.
            Total += If(Ch = vbTab, 4, 1)
        Next
        Return Total
    End Function

    Private Function RenderList(Doc As FlowDocument, Lines As List(Of String), Index As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As Integer
        '先把所有连续列表项摊平读入，再按缩进构建为一棵列表项树
        Dim Items As New List(Of MdListItem)
        While Index < Lines.Count
            Dim Line = Lines(Index)
            ' Unlike the dispatch pattern, the text group here may be empty, so a bare marker
            ' still forms an item.
            Dim Match = Regex.Match(Line, "^(\s*)([-*+]|\d{1,9}[.)])\s+(.*)$")
            If Not Match.Success Then
                ' A non-item line continues the previous item only if it is indented, non-blank
                ' and does not open another block; it is joined with a space. A blank line
                ' therefore ends the list.
                If Items.Count > 0 AndAlso Line.Trim() <> "" AndAlso (Line.StartsWith(" ") OrElse Line.StartsWith(vbTab)) AndAlso Not StartsNewBlock(Line, Lines, Index) Then
                    Items(Items.Count - 1).Text &= " " & Line.Trim() '列表项的懒惰续行
                    Index += 1
                Else
                    Exit While
                End If
            Else
                Dim Item As New MdListItem With {.Indent = IndentWidth(Match.Groups(1).Value), .Text = Match.Groups(3).Value}
                ' The written number is not kept; numbering comes from the List marker style.
                If Char.IsDigit(Match.Groups(2).Value(0)) Then
                    Item.Kind = "ol"
                Else
                    ' Only bullet items can be tasks: "[ ]", "[x]" or "[X]" at the start of the
                    ' text.
                    Dim CheckMatch = Regex.Match(Item.Text, "^\[([ xX])\]\s*(.*)$")
                    If CheckMatch.Success Then
                        Item.Kind = "task"
                        Item.Checked = CheckMatch.Groups(1).Value.Trim.ToLowerInvariant = "x"
                        Item.Text = CheckMatch.Groups(2).Value
                    Else
                        Item.Kind = "ul"
                    End If
                End If
                Items.Add(Item)
                Index += 1
            End If
        End While
        If Items.Count = 0 Then Return Index
        Dim Pos = 0
        ' Starting from the smallest indent lets a list whose items are all indented still form a
        ' top level.
        Dim Tree = BuildTree(Items, Pos, Items.Min(Function(Item) Item.Indent))
        For Each ListBlock In BuildListBlocks(Tree, 0, LinkBase, ImageBase, Owner)
            Doc.Blocks.Add(ListBlock)
        Next
        Return Index
    End Function

    ''' <summary>
    ''' Consumes items with indent at least Level, using Pos as a cursor shared across recursion. A
    ''' deeper item opens a sub-tree that is attached to the previous item's Children, and a
    ''' shallower item returns control to the caller. Indents 0, 2, 2, 0 give two top items, the
    ''' first with two children. A deeper item with no earlier sibling is spliced into the current
    ''' level.
    ''' </summary>
    Private Function BuildTree(Flat As List(Of MdListItem), ByRef Pos As Integer, Level As Integer) As List(Of MdListItem)
        Dim Result As New List(Of MdListItem)
        While Pos < Flat.Count
            If Flat(Pos).Indent < Level Then Exit While
            If Flat(Pos).Indent > Level Then
                Dim SubTree = BuildTree(Flat, Pos, Flat(Pos).Indent)
                If Result.Count > 0 Then
                    Result(Result.Count - 1).Children.AddRange(SubTree)
                Else
                    Result.AddRange(SubTree)
                End If
            Else
                Result.Add(Flat(Pos))
                Pos += 1
            End If
        End While
        Return Result
    End Function

    ''' <summary>
    ''' Consecutive items of the same Kind share one WPF List, and a change of Kind starts a new
    ''' List. The kinds ul, ul, ol therefore give two lists.
    ''' </summary>
    Private Function BuildListBlocks(Items As List(Of MdListItem), Depth As Integer, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As List(Of Block)
        Dim Result As New List(Of Block)
        Dim Pos = 0
        While Pos < Items.Count
            Dim Kind = Items(Pos).Kind
            ' Top-level lists get a larger bottom margin than nested ones.
            Dim MainList As New List With {.Margin = New Thickness(0, 2, 0, If(Depth = 0, 10, 4)), .Padding = New Thickness(18, 0, 0, 0), .MarkerStyle = MarkerStyleFor(Kind, Depth)}
            While Pos < Items.Count AndAlso Items(Pos).Kind = Kind
                Dim Item = Items(Pos)
                Dim Paragraph As New Paragraph With {.Margin = New Thickness(0, 1, 0, 3), .LineHeight = 21}
                ' Task lists use MarkerStyle None, so the checkbox glyph is written as text at the
                ' start of the item.
                If Item.Kind = "task" Then Paragraph.Inlines.Add(New Run(If(Item.Checked, "☑ ", "☐ ")))
                AddInlines(Paragraph, Item.Text, LinkBase, ImageBase, Owner)
                Dim ListItem As New ListItem(Paragraph)
                If Item.Children.Count > 0 Then
                    ' Nested lists are added inside the ListItem after its paragraph, which
                    ' indents them under their parent.
                    For Each ChildBlock In BuildListBlocks(Item.Children, Depth + 1, LinkBase, ImageBase, Owner)
                        ListItem.Blocks.Add(ChildBlock)
                    Next
                End If
                MainList.ListItems.Add(ListItem)
                Pos += 1
            End While
            Result.Add(MainList)
        End While
        Return Result
    End Function

    ''' <summary>
    ''' Ordered lists use decimal at depth 0, lower Latin at depth 1 and lower Roman deeper. Bullets
    ''' cycle disc, circle, square by depth mod 3.
    ''' </summary>
    Private Function MarkerStyleFor(Kind As String, Depth As Integer) As TextMarkerStyle
        If Kind = "task" Then Return TextMarkerStyle.None '任务列表自己画复选框
        If Kind = "ol" Then
            Select Case Depth
                Case 0 : Return TextMarkerStyle.Decimal
                Case 1 : Return TextMarkerStyle.LowerLatin
                Case Else : Return TextMarkerStyle.LowerRoman
            End Select
        End If
        Select Case Depth Mod 3
            Case 0 : Return TextMarkerStyle.Disc
            Case 1 : Return TextMarkerStyle.Circle
            Case Else : Return TextMarkerStyle.Square
        End Select
    End Function

#End Region

#Region "行内解析"

    ''' <summary>
    ''' One emphasis match; End is the index just past the closing marker, where parsing resumes.
    ''' </summary>
    Private Class MdEmphasis
        Public Kind As String = "" '"b"、"i"、"bi" 或 "s"
        Public Text As String = ""
        Public [End] As Integer
    End Class

    Private Sub AddInlines(P As Paragraph, Text As String, LinkBase As String, ImageBase As String, Owner As FrameworkElement)
        For Each ParsedInline In ParseInline(Text, LinkBase, ImageBase, Owner)
            P.Inlines.Add(ParsedInline)
        Next
    End Sub

    ''' <summary>
    ''' Checks in this order at each position: backslash escape, code span, image or link, emphasis,
    ''' and then literal text. Plain characters build up in Buffer and are flushed as one Run before
    ''' any styled inline is added.
    ''' </summary>
    Private Function ParseInline(Text As String, LinkBase As String, ImageBase As String, Owner As FrameworkElement) As List(Of Inline)
        Dim Result As New List(Of Inline)
        Dim Buffer As New StringBuilder
        Dim Index = 0
        While Index < Text.Length
            Dim Ch = Text(Index)
            ' Only the listed punctuation can be escaped; any other backslash stays as a literal
            ' character.
            If Ch = "\"c AndAlso Index + 1 < Text.Length AndAlso "\`*_{}[]()#+-.!~>|".IndexOf(Text(Index + 1)) >= 0 Then
                Buffer.Append(Text(Index + 1))
                Index += 2
                Continue While
            End If
            If Ch = "`"c Then
                Dim EndIndex = Text.IndexOf("`"c, Index + 1)
                ' The span closes at the next backtick and its content is not parsed further. An
                ' unmatched backtick or an empty "``" fails this check and falls through as
                ' literal text.
                If EndIndex > Index + 1 Then
                    FlushInline(Result, Buffer)
                    Result.Add(New Run(Text.Substring(Index + 1, EndIndex - Index - 1)) With {.FontFamily = MonoFont, .FontSize = 12, .Background = ThemeBrush(Owner, "ColorBrushGray7", "ColorBrushGray8")})
                    Index = EndIndex + 1
                    Continue While
                End If
            End If
            If Ch = "!"c OrElse Ch = "["c Then
                Dim IsImage = Ch = "!"c
                Dim BracketStart = If(IsImage, Index + 1, Index)
                If BracketStart < Text.Length AndAlso Text(BracketStart) = "["c Then
                    ' FindClosing counts nesting, so a label such as "[a [b] c]" closes at its
                    ' last bracket.
                    Dim LabelEnd = FindClosing(Text, BracketStart, "["c, "]"c)
                    ' FindClosing returns -1 when nothing closes, which fails the LabelEnd > 0
                    ' test.
                    If LabelEnd > 0 AndAlso LabelEnd + 1 < Text.Length AndAlso Text(LabelEnd + 1) = "("c Then
                        Dim UrlEnd = FindClosing(Text, LabelEnd + 1, "("c, ")"c)
                        If UrlEnd > 0 Then
                            Dim Label = Text.Substring(BracketStart + 1, LabelEnd - BracketStart - 1)
                            Dim Target = Text.Substring(LabelEnd + 2, UrlEnd - LabelEnd - 2).Trim
                            Dim SpaceIndex = Target.IndexOfAny({" "c, vbTab(0)})
                            ' For (pic.png "caption"), the target becomes "pic.png".
                            If SpaceIndex > 0 Then Target = Target.Substring(0, SpaceIndex) '可能存在的标题，不带入解析
                            FlushInline(Result, Buffer)
                            Dim Media As Inline = Nothing
                            If IsImage Then Media = BuildImage(Label, Target, ImageBase, Owner)
                            ' An image whose URL cannot be resolved falls back to a link, or to
                            ' plain label text if BuildLink cannot resolve it either.
                            If Media Is Nothing Then Media = BuildLink(Label, Target, LinkBase, Owner, IsImage)
                            Result.Add(Media)
                            Index = UrlEnd + 1
                            Continue While
                        End If
                    End If
                End If
            End If
            Dim Emphasis = MatchEmphasis(Text, Index)
            If Emphasis IsNot Nothing Then
                FlushInline(Result, Buffer)
                Dim Span As New Span
                ' Emphasis content is parsed again, so links, code and other emphasis can nest
                ' inside it.
                For Each InnerInline In ParseInline(Emphasis.Text, LinkBase, ImageBase, Owner)
                    Span.Inlines.Add(InnerInline)
                Next
                Select Case Emphasis.Kind
                    Case "b" : Span.FontWeight = FontWeights.Bold
                    Case "i" : Span.FontStyle = FontStyles.Italic
                    Case "bi" : Span.FontWeight = FontWeights.Bold : Span.FontStyle = FontStyles.Italic
                    Case "s" : Span.TextDecorations = TextDecorations.Strikethrough
                End Select
                Result.Add(Span)
                Index = Emphasis.End
                Continue While
            End If
            Buffer.Append(Ch)
            Index += 1
        End While
        FlushInline(Result, Buffer)
        Return Result
    End Function

    Private Sub FlushInline(Result As List(Of Inline), Buffer As StringBuilder)
        If Buffer.Length = 0 Then Exit Sub
        Result.Add(New Run(Buffer.ToString))
        Buffer.Clear()
    End Sub

    '解析带嵌套深度的闭合字符，返回当前闭合括号的位置，不存在时返回-1
    Private Function FindClosing(Text As String, OpenIndex As Integer, OpenChar As Char, CloseChar As Char) As Integer
        ' Depth starts at 0 and the opening character at OpenIndex raises it to 1. A backslash
        ' skips the next character, so "[a\]b]" closes at the final bracket.
        Dim Depth = 0
        Dim Index = OpenIndex
        While Index < Text.Length
            If Text(Index) = "\"c Then
                Index += 2
                Continue While
            End If
            If Text(Index) = OpenChar Then
                Depth += 1
            ElseIf Text(Index) = CloseChar Then
                Depth -= 1
                If Depth = 0 Then Return Index
            End If
            Index += 1
        End While
        Return -1
    End Function

    '处理一种标记文本的匹配，粗略模拟当下的Markdown方案
    Private Function MatchEmphasis(Text As String, Pos As Integer) As MdEmphasis
        ' Longer markers are tried first, so "***" wins over "**" and "*", and "**x**" becomes
        ' bold rather than an italic "*x*" wrapped in stars.
        Dim Marks = {"***", "___", "**", "__", "~~", "*", "_"}
        For Each Mark In Marks
            If Pos + Mark.Length > Text.Length OrElse Text.Substring(Pos, Mark.Length) <> Mark Then Continue For
            ' An underscore marker preceded by a letter or digit is skipped, as is one followed by
            ' a letter or digit at the close, so words like snake_case stay literal.
            If Mark.StartsWith("_") AndAlso Pos > 0 AndAlso Char.IsLetterOrDigit(Text(Pos - 1)) Then Continue For
            ' The close is the next occurrence of the same marker, so a marker cannot nest inside
            ' itself.
            Dim CloseIndex = Text.IndexOf(Mark, Pos + Mark.Length, StringComparison.Ordinal)
            ' This single test rejects both a missing close (-1) and an empty span such as "****".
            If CloseIndex <= Pos + Mark.Length Then Continue For
            Dim Content = Text.Substring(Pos + Mark.Length, CloseIndex - Pos - Mark.Length)
            If Content.Trim() = "" Then Continue For '内容不应是纯空白
            If Mark.StartsWith("_") AndAlso CloseIndex + Mark.Length < Text.Length AndAlso Char.IsLetterOrDigit(Text(CloseIndex + Mark.Length)) Then Continue For
            Dim Kind = "i"
            If Mark.Length = 3 Then
                Kind = "bi"
            ElseIf Mark = "**" OrElse Mark = "__" Then
                Kind = "b"
            ElseIf Mark = "~~" Then
                Kind = "s"
            End If
            Return New MdEmphasis With {.Kind = Kind, .Text = Content, .End = CloseIndex + Mark.Length}
        Next
        Return Nothing
    End Function

    Private Function BuildLink(Label As String, Target As String, LinkBase As String, Owner As FrameworkElement, IsImageFallback As Boolean) As Inline
        Dim LinkUri = ResolveUri(Target, LinkBase)
        ' An empty label shows the target itself as the link text.
        Dim Content = If(Label = "", Target, Label)
        ' Targets that cannot be resolved, or whose scheme is not http or https, render as plain
        ' text.
        If LinkUri Is Nothing Then Return New Run(Content)
        Dim TheLink As New Hyperlink(New Run(Content)) With {.NavigateUri = LinkUri, .ToolTip = LinkUri.AbsoluteUri}
        ' The click is routed to ModBase.OpenWebsite with the absolute URI and marked handled.
        AddHandler TheLink.RequestNavigate, Sub(Sender, E)
                                                ModBase.OpenWebsite(E.Uri.AbsoluteUri)
                                                E.Handled = True
                                            End Sub
        Return TheLink
    End Function

    Private Function BuildImage(Label As String, Target As String, ImageBase As String, Owner As FrameworkElement) As Inline
        Dim ImageUrl = ResolveImageUrl(Target, ImageBase)
        If ImageUrl = "" Then Return Nothing
        ' Uniform stretch inside the max bounds keeps the image's aspect ratio while limiting its
        ' size.
        Dim Image As New MyImage With {.Source = ImageUrl, .Stretch = Media.Stretch.Uniform, .MaxWidth = 620, .MaxHeight = 260, .Margin = New Thickness(0, 4, 0, 6)}
        Image.ToolTip = If(Label = "", ImageUrl, Label)
        Image.Cursor = Input.Cursors.Hand
        ' Any mouse button press on the image passes its resolved URL to ModBase.OpenWebsite.
        AddHandler Image.MouseDown, Sub() ModBase.OpenWebsite(ImageUrl)
        Return New InlineUIContainer(Image)
    End Function

    Private Function ResolveUri(Raw As String, Base As String) As Uri
        If String.IsNullOrWhiteSpace(Raw) Then Return Nothing
        Dim Result As Uri = Nothing
        Try
            If Base <> "" Then
                ' A relative target is combined with Base, while an absolute target replaces it. A
                ' Base that is not an absolute URI makes the constructor throw, which is caught
                ' below.
                Uri.TryCreate(New Uri(Base), Raw.Trim, Result)
            Else
                Uri.TryCreate(Raw.Trim, UriKind.Absolute, Result)
            End If
        Catch
            Return Nothing
        End Try
        ' Only http and https survive, so schemes such as mailto or file render as plain text.
        If Result Is Nothing OrElse (Result.Scheme <> "http" AndAlso Result.Scheme <> "https") Then Return Nothing
        Return Result
    End Function

    Private Function ResolveImageUrl(Raw As String, ImageBase As String) As String
        If String.IsNullOrWhiteSpace(Raw) Then Return ""
        Dim Target = Raw.Trim
        If Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            '常见的 GitHub 页面地址修正为 raw 地址再返回
            If Target.Contains("github.com") AndAlso Target.Contains("/blob/") Then Return Target.Replace("github.com", "raw.githubusercontent.com").Replace("/blob/", "/")
            Return Target
        End If
        ' Fragment anchors and relative paths without a base yield "", which sends ParseInline to
        ' the link fallback.
        If ImageBase = "" OrElse Target.StartsWith("#") Then Return ""
        Try
            ' Leading dots and slashes are stripped, so "./img/a.png", "/img/a.png" and
            ' "../img/a.png" all resolve to img/a.png under ImageBase.
            Return New Uri(New Uri(ImageBase), Target.TrimStart("."c, "/"c)).AbsoluteUri
        Catch
            Return ""
        End Try
    End Function

    Private Function ThemeBrush(Owner As FrameworkElement, Key As String, Optional FallbackKey As String = "") As Brush
        ' Tries Key, then FallbackKey, then "ColorBrush1". Each key is looked up on Owner and then
        ' on the application, and the first resource that is a Brush wins. A resource that is not
        ' a Brush is skipped, and Nothing is returned when no key matches.
        For Each TempKey In {Key, FallbackKey, "ColorBrush1"}
            If String.IsNullOrWhiteSpace(TempKey) Then Continue For
            Dim TempResult As Brush = Nothing
            Try
                TempResult = TryCast(If(Owner Is Nothing, Nothing, Owner.TryFindResource(TempKey)), Brush)
                If TempResult Is Nothing AndAlso Application.Current IsNot Nothing Then TempResult = TryCast(Application.Current.TryFindResource(TempKey), Brush)
            Catch
                TempResult = Nothing
            End Try
            If TempResult IsNot Nothing Then Return TempResult
        Next
        Return Nothing
    End Function

#End Region

End Module
