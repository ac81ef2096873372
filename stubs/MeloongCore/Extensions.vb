' Stand-in for the MeloongCore library (MeloongCore.Extensions), written for this project.
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace MeloongCore.Extensions

    Public Module EnumerableExtensions

        ''' <summary>Joins the items' text with the separator.</summary>
        <Extension>
        Public Function Join(Of T)(Items As IEnumerable(Of T), Separator As String) As String
            Return String.Join(Separator, Items)
        End Function

    End Module

    Public Module StreamExtensions

        ''' <summary>Reads the stream to its end as text and closes it.</summary>
        <Extension>
        Public Function ReadString(Stream As Stream, TextEncoding As Encoding) As String
            Using Reader As New StreamReader(Stream, TextEncoding)
                Return Reader.ReadToEnd()
            End Using
        End Function

    End Module

    Public Module ExceptionExtensions

        ''' <summary>Rethrows the exception (keeping its stack) when it is a cancellation.</summary>
        <Extension>
        Public Sub ThrowIfCanceled(Ex As Exception)
            If TypeOf Ex Is OperationCanceledException OrElse TypeOf Ex Is ThreadInterruptedException Then ExceptionDispatchInfo.Capture(Ex).Throw()
        End Sub

        ''' <summary>The messages of the exception and its inner exceptions, one per line; with ShowDetail also types and stack traces.</summary>
        <Extension>
        Public Function GetDisplay(Ex As Exception, Optional ShowDetail As Boolean = True) As String
            Dim Lines As New List(Of String)
            Dim Current = Ex
            Do While Current IsNot Nothing
                Dim Prefix = If(Lines.Count = 0, "", "→ ")
                If ShowDetail Then
                    Lines.Add($"{Prefix}{Current.GetType().FullName}: {Current.Message}")
                    If Current.StackTrace IsNot Nothing Then Lines.Add(Current.StackTrace)
                Else
                    Lines.Add(Prefix & Current.Message)
                End If
                Current = Current.InnerException
            Loop
            Return String.Join(Environment.NewLine, Lines)
        End Function

    End Module

    Public Module StringExtensions

        Private ReadOnly JsonSettings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}

        ''' <summary>Splits the text at every occurrence of the separator; RemoveEmpty drops empty parts.</summary>
        Public Function Split(Text As String, Separator As String, Optional RemoveEmpty As Boolean = False) As String()
            Return Text.Split(Separator, If(RemoveEmpty, StringSplitOptions.RemoveEmptyEntries, StringSplitOptions.None))
        End Function

        <Extension>
        Public Function DeserializeJson(Of T)(Text As String) As T
            Return JsonConvert.DeserializeObject(Of T)(Text, JsonSettings)
        End Function

        ''' <summary>Parses the text as any JSON value (object, array or plain value).</summary>
        <Extension>
        Public Function DeserializeJson(Text As String) As JToken
            Return JsonConvert.DeserializeObject(Of JToken)(Text, JsonSettings)
        End Function

        ''' <summary>Ordinal StartsWith.</summary>
        <Extension>
        Public Function StartsWithF(Text As String, Value As String, Optional IgnoreCase As Boolean = False) As Boolean
            Return Text.StartsWith(Value, If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        End Function

        ''' <summary>Ordinal EndsWith.</summary>
        <Extension>
        Public Function EndsWithF(Text As String, Value As String, Optional IgnoreCase As Boolean = False) As Boolean
            Return Text.EndsWith(Value, If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        End Function

        ''' <summary>The part after the first occurrence of Value; empty when it does not occur.</summary>
        <Extension>
        Public Function AfterFirst(Text As String, Value As String) As String
            Dim Index = Text.IndexOf(Value, StringComparison.Ordinal)
            Return If(Index < 0, "", Text.Substring(Index + Value.Length))
        End Function

        ''' <summary>The part before the first occurrence of Value; the whole text when it does not occur.</summary>
        <Extension>
        Public Function BeforeFirst(Text As String, Value As String) As String
            Dim Index = Text.IndexOf(Value, StringComparison.Ordinal)
            Return If(Index < 0, Text, Text.Substring(0, Index))
        End Function

        ''' <summary>A hash that stays the same across runs: 64-bit FNV-1a over the UTF-8 bytes.</summary>
        <Extension>
        Public Function GetStableHashCode(Text As String) As ULong
            Dim Hash As ULong = 14695981039346656037UL
            For Each B In Encoding.UTF8.GetBytes(Text)
                Hash = Hash Xor B
                ' Multiplied in 128 bits and cut to the low 64, as VB checks ULong overflow.
                Hash = CType(CType(Hash, UInt128) * 1099511628211UL And ULong.MaxValue, ULong)
            Next
            Return Hash
        End Function

        <Extension>
        Public Function Lower(Text As String) As String
            Return Text.ToLowerInvariant()
        End Function

        <Extension>
        Public Function RegexReplace(Text As String, Pattern As String, Replacement As String) As String
            Return Regex.Replace(Text, Pattern, Replacement)
        End Function

        ''' <summary>Replaces every line ending (CRLF, CR, LF); with MergeRuns a run of consecutive line endings becomes one replacement.</summary>
        <Extension>
        Public Function ReplaceLineEndings(Text As String, Replacement As String, MergeRuns As Boolean) As String
            Return Regex.Replace(Text, If(MergeRuns, "(\r\n|\r|\n)+", "\r\n|\r|\n"), Replacement.Replace("$", "$$"))
        End Function

    End Module

End Namespace
