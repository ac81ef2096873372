' Checks that the parameters of a mobile gateway request have the shape each method expects, and
' builds the error reply sent when a request fails. The validator works in two stages. First, each
' recognised method gets its own rules, and many of them return a verdict straight away. Any
' method that is not decided there falls through to shared checks on well-known identifier, text
' and number fields, and then to a final check on "address". Failure produces the standard
' response object with ok set to false and an error code.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway
    ''' <summary>
    ''' Returns True only when every rule for the method holds. Any exception raised along the way
    ''' counts as invalid input, for example a cast from the wrong token type or an integer too
    ''' large for Long.
    ''' </summary>
    Private Function ValidMobileParameters(Method As String, Parameters As JObject) As Boolean
        ' These two methods are accepted even when Parameters is Nothing, because they are checked
        ' before the null test below.
        If Method = "system.ping" OrElse Method = "instance.info" Then
            Return True
        End If
        ' Caps the property count at 24 so the later scans over property names stay small.
        If Parameters Is Nothing OrElse Parameters.Count > 24 Then
            Return False
        End If
        ' The Catch at the end turns conversion failures from CStr, CLng or DirectCast into a
        ' False result.
        Try
            If Method.StartsWith("file.download.", StringComparison.Ordinal) Then
                If Method = "file.download.begin" Then
                    ' Requires exactly sessionId and attachmentId. The attachmentId must be
                    ' "sha256:" followed by 64 lowercase hex characters; uppercase hex is
                    ' rejected.
                    Return Parameters.Count = 2 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso
                        Parameters("attachmentId")?.Type = JTokenType.String AndAlso
                        Regex.IsMatch(CStr(Parameters("attachmentId")), "\Asha256:[a-f0-9]{64}\z")
                End If
                ' For file.download.read, the offset is capped at 1073741824 (1 GiB). Every other
                ' file.download.* method, apart from begin, may carry only downloadId.
                Return IsIdentifier(Parameters("downloadId")) AndAlso If(Method = "file.download.read",
                    Parameters.Count = 2 AndAlso
                    Parameters("offset")?.Type = JTokenType.Integer AndAlso
                    CLng(Parameters("offset")) >= 0 AndAlso
                    CLng(Parameters("offset")) <= 1073741824L, Parameters.Count = 1)
            End If
            If Method.StartsWith("session.approval.", StringComparison.Ordinal) Then
                ' Every session.approval.* method needs subscriptionId, so the exact counts below
                ' include it.
                If Not IsIdentifier(Parameters("subscriptionId")) Then Return False
                If Method = "session.approval.subscribe" Then Return Parameters.Count = 2 AndAlso IsIdentifier(Parameters("sessionId"))
                If Method = "session.approval.decide" Then
                    ' Only "allowed-once" and "rejected" are accepted decisions, and the match is
                    ' case-sensitive.
                    Return Parameters.Count = 3 AndAlso IsIdentifier(Parameters("requestId")) AndAlso
                        Parameters("decision")?.Type = JTokenType.String AndAlso
                        (CStr(Parameters("decision")) = "allowed-once" OrElse
                         CStr(Parameters("decision")) = "rejected")
                End If
                Return Parameters.Count = 1
            End If
            If Method.StartsWith("file.upload.", StringComparison.Ordinal) Then
                If Method = "file.upload.begin" Then
                    ' Caps an upload at 16777216 bytes (16 MiB). The sha256 is a bare 64-character
                    ' lowercase hex string, with no "sha256:" prefix as used for downloads.
                    Return Parameters.Count = 4 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso
                        Parameters("name")?.Type = JTokenType.String AndAlso
                        CStr(Parameters("name")).Length <= 255 AndAlso
                        Parameters("totalBytes")?.Type = JTokenType.Integer AndAlso
                        CLng(Parameters("totalBytes")) >= 0 AndAlso
                        CLng(Parameters("totalBytes")) <= 16777216L AndAlso
                        Parameters("sha256")?.Type = JTokenType.String AndAlso
                        Regex.IsMatch(CStr(Parameters("sha256")), "\A[a-f0-9]{64}\z")
                End If
                ' A chunk offset may equal 16777216, so a zero-length remainder at the end
                ' position still passes. The data string is limited to 65536 characters, counted
                ' as characters and not bytes.
                Return IsIdentifier(Parameters("uploadId")) AndAlso If(Method = "file.upload.chunk",
                    Parameters.Count = 3 AndAlso
                    Parameters("offset")?.Type = JTokenType.Integer AndAlso
                    CLng(Parameters("offset")) >= 0 AndAlso
                    CLng(Parameters("offset")) <= 16777216L AndAlso
                    Parameters("data")?.Type = JTokenType.String AndAlso
                    CStr(Parameters("data")).Length > 0 AndAlso
                    CStr(Parameters("data")).Length <= 65536,
                    Parameters.Count = 1)
            End If
            If Method = "session.pin" Then
                Return Parameters.Count = 2 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso
                    Parameters("pinned")?.Type = JTokenType.Boolean
            End If
            If Method = "workspace.list" Then Return Parameters.Count = 0
            If Method = "workspace.insertSessionBefore" Then
                ' Rejects any property name outside the three allowed ones. This method returns
                ' early, so the shared field checks further down never run for it.
                Return Parameters.Properties().All(Function(p) {"workspaceId", "sessionId", "beforeSessionId"}.Contains(p.Name)) AndAlso
                    IsIdentifier(Parameters("workspaceId")) AndAlso IsIdentifier(Parameters("sessionId")) AndAlso
                    (Parameters("beforeSessionId") Is Nothing OrElse IsIdentifier(Parameters("beforeSessionId")))
            End If
            ' These rules apply only when session.list is filtered or sorted. An unfiltered list
            ' skips this block and may still carry a cursor through the shared checks.
            If Method = "session.list" AndAlso
               (Not Parameters("workspaceId") Is Nothing OrElse Not Parameters("sort") Is Nothing) Then
                If Not Parameters("cursor") Is Nothing OrElse
                   Not Parameters.Properties().All(Function(p) {"workspaceId", "sort", "limit"}.Contains(p.Name)) Then Return False
                If Not Parameters("workspaceId") Is Nothing AndAlso Not IsIdentifier(Parameters("workspaceId")) Then Return False
                If Not Parameters("sort") Is Nothing AndAlso (Parameters("sort").Type <> JTokenType.String OrElse
                   Not {"activity", "manual"}.Contains(CStr(Parameters("sort")))) Then Return False
                ' Manual ordering is defined only within a workspace, so sort "manual" without
                ' workspaceId is rejected. For example, {sort:"manual"} fails, while
                ' {sort:"manual", workspaceId:"w1"} goes on to the shared checks.
                If CStr(Parameters("sort")) = "manual" AndAlso Parameters("workspaceId") Is Nothing Then
                    Return False
                End If
            End If
            If Method = "session.context" Then
                ' Checks sessionId and a non-negative integer seq before the allowed-name check. A
                ' seq of the wrong type is caught here.
                If Not (IsIdentifier(Parameters("sessionId")) AndAlso
                   Not Parameters("seq")?.Type <> JTokenType.Integer AndAlso
                   CLng(Parameters("seq")) >= 0) Then Return False
                If Not Parameters.Properties().All(Function(p) {"sessionId", "seq", "throughSeq", "before", "after"}.Contains(p.Name)) Then Return False
                For Each boundaryName In {"throughSeq", "before", "after"}
                    Dim boundaryValue As JToken = Parameters(boundaryName)
                    If Not boundaryValue Is Nothing Then
                        ' throughSeq may go up to 9007199254740991, which is 2^53−1, the largest
                        ' integer a double holds exactly. The before and after window counts are
                        ' capped at 25.
                        Dim maxBoundary As Long = If(boundaryName = "throughSeq", 9007199254740991L, 25)
                        If boundaryValue.Type <> JTokenType.Integer OrElse
                           CLng(boundaryValue) < 0 OrElse CLng(boundaryValue) > maxBoundary Then Return False
                    End If
                Next
                ' This branch returns without the shared checks, so seq gets the same 2^53−1
                ' ceiling here.
                Return CLng(Parameters("seq")) <= 9007199254740991L
            End If
            ' A search that carries a cursor is a continuation, so it must carry nothing else. The
            ' same single-cursor shape is used to cancel a search.
            If Method = "session.search.cancel" OrElse
               (Method = "session.search" AndAlso Not Parameters("cursor") Is Nothing) Then
                Return Parameters.Count = 1 AndAlso IsIdentifier(Parameters("cursor"))
            End If
            If Method = "session.search" Then
                ' A new search needs a query that is not blank, has at most 4096 characters and
                ' contains no NUL. The optional limit here is 1–20, narrower than the shared limit
                ' rule.
                Return Parameters.Properties().All(Function(p) {"query", "includeArchived", "limit"}.Contains(p.Name)) AndAlso
                    Parameters("query")?.Type = JTokenType.String AndAlso
                    Not String.IsNullOrWhiteSpace(CStr(Parameters("query"))) AndAlso
                    CStr(Parameters("query")).Length <= 4096 AndAlso
                    Not CStr(Parameters("query")).Contains(vbNullChar) AndAlso
                    (Parameters("includeArchived") Is Nothing OrElse Parameters("includeArchived").Type = JTokenType.Boolean) AndAlso
                    (Parameters("limit") Is Nothing OrElse
                     Parameters("limit").Type = JTokenType.Integer AndAlso CLng(Parameters("limit")) >= 1 AndAlso CLng(Parameters("limit")) <= 20)
            End If
            If Method = "session.archive" OrElse Method = "session.unarchive" Then
                Return Parameters.Count = 1 AndAlso IsIdentifier(Parameters("sessionId"))
            End If
            If Method = "session.question.answer" Then
                ' Only the element count of answers is checked (1–32); the contents of the array
                ' are not inspected.
                Return Parameters.Count = 3 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso IsIdentifier(Parameters("callId")) AndAlso
                    Parameters("answers")?.Type = JTokenType.Array AndAlso
                    DirectCast(Parameters("answers"), JArray).Count >= 1 AndAlso DirectCast(Parameters("answers"), JArray).Count <= 32
            End If
            If Method = "session.queue.editText" Then
                ' Requires the 64-hex content hash that the caller expects. The text may be empty
                ' but must stay within 65536 characters with no NUL.
                Return Parameters.Count = 4 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso IsIdentifier(Parameters("itemId")) AndAlso
                    Parameters("text")?.Type = JTokenType.String AndAlso
                    CStr(Parameters("text")).Length <= 65536 AndAlso
                    Not CStr(Parameters("text")).Contains(vbNullChar) AndAlso
                    Parameters("expectedContentHash")?.Type = JTokenType.String AndAlso
                    Regex.IsMatch(CStr(Parameters("expectedContentHash")), "\A[a-f0-9]{64}\z")
            End If
            ' Only rejects a bad offset on session.archive.list; the request then falls through to
            ' the shared checks.
            If Method = "session.archive.list" AndAlso Not Parameters("offset") Is Nothing AndAlso
               (Parameters("offset").Type <> JTokenType.Integer OrElse CLng(Parameters("offset")) < 0) Then Return False
            ' The shared checks apply to every method that reaches this point, including methods
            ' not named above. Any of these id fields that is present must be an identifier.
            For Each idName In {"sessionId", "parentSessionId", "childSessionId", "attachmentId", "subscriptionId", "contentId",
                                "clientRequestId", "itemId", "workspaceId"}
                If Not Parameters(idName) Is Nothing AndAlso Not IsIdentifier(Parameters(idName)) Then Return False
            Next
            ' Each listed text field, if present, must be a string of at most 4096 characters with
            ' no NUL.
            For Each textName In {"cursor", "cwd", "agentPreset", "title", "provider", "model", "reasoningEffort", "clientTimeZone"}
                Dim value As JToken = Parameters(textName)
                If Not value Is Nothing AndAlso (value.Type <> JTokenType.String OrElse
                   CStr(value).Length > 4096 OrElse CStr(value).Contains(vbNullChar)) Then Return False
            Next
            For Each numberName In {"limit", "maxMessages", "afterSeq", "throughSeq", "beforeSeq", "seq", "atSeq"}
                Dim value As JToken = Parameters(numberName)
                If Not value Is Nothing Then
                    If value.Type <> JTokenType.Integer Then Return False
                    Dim number As Long = CLng(value)
                    ' afterSeq and throughSeq accept −1, limit and maxMessages start at 1, and the
                    ' other listed numbers start at 0.
                    Dim minimum As Long = If(numberName = "afterSeq" OrElse numberName = "throughSeq", -1,
                        If(numberName = "limit" OrElse numberName = "maxMessages", 1, 0))
                    ' The limit ceiling depends on the method. For example, limit 150 passes for
                    ' session.events (max 200) but fails for session.list (max 100).
                    Dim maximum As Long = If(numberName = "limit",
                        If(Method = "session.events", 200, 100),
                        If(numberName = "maxMessages", 100, Long.MaxValue))
                    If number < minimum OrElse number > maximum Then Return False
                End If
            Next
            If Method = "session.prompt.status" Then
                Return Parameters.Count = 2 AndAlso IsIdentifier(Parameters("sessionId")) AndAlso IsIdentifier(Parameters("clientRequestId"))
            End If
            If Method = "session.prompt" Then
                ' A prompt needs both ids and a content array with at least one element. The
                ' element contents are not checked here.
                If Not (IsIdentifier(Parameters("sessionId")) AndAlso IsIdentifier(Parameters("clientRequestId")) AndAlso
                   Not Parameters("content")?.Type <> JTokenType.Array AndAlso
                   DirectCast(Parameters("content"), JArray).Count >= 1) Then Return False
                ' A mode that is not a string makes CStr throw, which the Catch turns into False.
                If Not Parameters("mode") Is Nothing AndAlso
                   CStr(Parameters("mode")) <> "queue" AndAlso CStr(Parameters("mode")) <> "steer" Then Return False
            End If
            ' Every method that has not returned by now is valid only if address is absent or is a
            ' JSON object.
            Return Parameters("address") Is Nothing OrElse Parameters("address").Type = JTokenType.Object
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the version-1 response envelope for a failed request: ok is false, and error carries
    ''' only the code. Id is echoed so the client can match the reply to its request.
    ''' </summary>
    Private Function Failure(Id As String, Code As String) As JObject
        Return New JObject From {
            {"v", 1}, {"type", "response"}, {"id", Id}, {"ok", False},
            {"error", New JObject From {{"code", Code}}}
        }
    End Function

End Module
