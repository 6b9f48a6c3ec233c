Imports System.ComponentModel

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    ''' <summary>
    ''' Resolves #if / #elseif / #else / #endif blocks in command lines and keeps the lines of the
    ''' branches that hold. A condition is one value (true when it is True, a number other than 0 or
    ''' other non-empty text) or two values compared with =, ==, &lt;&gt;, !=, &lt;, &gt;, &lt;= or &gt;=
    ''' (as numbers when both are numbers, otherwise as text ignoring case). Each value goes through
    ''' GetValueCallback, which may cancel the parse.
    ''' </summary>
    Public Class Parser

        ''' <summary>
        ''' Called once per unquoted operand with its trimmed text and a fresh CancelEventArgs, and
        ''' the object it returns becomes invariant-culture text. Left as Nothing, each operand is
        ''' its own value, so "#if 1" holds and "#if x" holds as non-empty text. Setting Cancel ends
        ''' Parse with LastError "Aborted at ...".
        ''' </summary>
        Public Property GetValueCallback As Func(Of String, CancelEventArgs, Object)

        ''' <summary>The lines kept by the last Parse.</summary>
        Public Property Result As List(Of String)

        ''' <summary>Why the last Parse failed.</summary>
        Public Property LastError As String

        ''' <summary>
        ''' One open #if on the stack. ParentActive says whether the enclosing lines were kept.
        ''' Active says whether the current branch keeps lines. Taken says a branch already held,
        ''' which shuts off later branches. HadElse rejects any #elseif or second #else that follows
        ''' an #else.
        ''' </summary>
        Private Class Block
            Public ParentActive As Boolean
            Public Active As Boolean
            Public Taken As Boolean
            Public HadElse As Boolean
        End Class

        ''' <summary>
        ''' Two-character operators come before the single characters they begin with. If "&lt;"
        ''' were tried first, "a &lt;= b" would split into "a" and "= b".
        ''' </summary>
        Private Shared ReadOnly Operators As String() = {"==", "<>", "!=", "<=", ">=", "=", "<", ">"}

        ''' <summary>
        ''' Walks the lines once, keeping a stack of open blocks and a flag for whether the current
        ''' line is kept. Directive lines never reach Result. On the first error it returns False
        ''' with LastError set, and Result holds only the lines kept so far. An empty list gives
        ''' True and an empty Result.
        ''' </summary>
        Public Function Parse(lines As List(Of String)) As Boolean
            Result = New List(Of String)
            LastError = Nothing
            Dim blocks As New Stack(Of Block)
            Dim active = True

            For Each line In lines
                Dim trimmed = line.Trim()
                ' The first word, split on a space or tab and lowered, picks the directive: "#IF
                ' x = 1" gives "#if" with rest "x = 1". A word like "#ifdef" is no directive and
                ' is kept as an ordinary line.
                Dim directive = trimmed.Split({" "c, ControlChars.Tab}, 2)(0).ToLowerInvariant()
                Dim rest = trimmed.Substring(directive.Length).Trim()
                Select Case directive
                    Case "#if"
                        Dim block As New Block With {.ParentActive = active}
                        ' Conditions are evaluated only inside kept code. Under a false branch, a
                        ' nested #if never calls GetValueCallback, and its block stays inactive
                        ' and untaken.
                        If active Then
                            Dim holds As Boolean
                            If Not Evaluate(rest, holds) Then Return False
                            block.Active = holds
                            block.Taken = holds
                        End If
                        blocks.Push(block)
                        active = block.Active
                    Case "#elseif"
                        ' Example: for #if 0, #elseif 1, #elseif 1, the first #elseif holds and
                        ' sets Taken, so the second is never evaluated and its lines are dropped.
                        If blocks.Count = 0 OrElse blocks.Peek.HadElse Then Return Fail($"#elseif without #if: {line}")
                        Dim block = blocks.Peek
                        block.Active = False
                        If block.ParentActive AndAlso Not block.Taken Then
                            Dim holds As Boolean
                            If Not Evaluate(rest, holds) Then Return False
                            block.Active = holds
                            block.Taken = holds
                        End If
                        active = block.Active
                    Case "#else"
                        If blocks.Count = 0 OrElse blocks.Peek.HadElse Then Return Fail($"#else without #if: {line}")
                        Dim block = blocks.Peek
                        block.HadElse = True
                        block.Active = block.ParentActive AndAlso Not block.Taken
                        active = block.Active
                    Case "#endif"
                        If blocks.Count = 0 Then Return Fail($"#endif without #if: {line}")
                        ' The ParentActive saved at #if brings back the enclosing state, whatever
                        ' the inner branches did.
                        active = blocks.Pop().ParentActive
                    Case Else
                        If active Then Result.Add(line)
                End Select
            Next

            If blocks.Count > 0 Then Return Fail("#if without #endif")
            Return True
        End Function

        Private Function Fail(message As String) As Boolean
            LastError = message
            Return False
        End Function

        ''' <summary>
        ''' Returns False only on an error, such as an empty condition or a cancel; the truth goes
        ''' into holds. The condition is split once, at the first operator found in Operators order,
        ''' so in "a = b = c" the left value is "a" and "b = c" goes whole to GetValue.
        ''' </summary>
        Private Function Evaluate(condition As String, ByRef holds As Boolean) As Boolean
            If condition = "" Then Return Fail("#if without a condition")

            For Each op In Operators
                Dim position = FindOperator(condition, op)
                If position < 0 Then Continue For
                Dim left As String = Nothing, right As String = Nothing
                If Not GetValue(condition.Substring(0, position), left) OrElse
                   Not GetValue(condition.Substring(position + op.Length), right) Then Return False
                Dim leftNumber, rightNumber As Double
                ' Both sides are compared as numbers when both parse in invariant culture,
                ' otherwise as text ignoring case. So 10 > 9 holds, although "10" sorts before "9"
                ' as text.
                Dim comparison = If(Double.TryParse(left, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, leftNumber) AndAlso
                                    Double.TryParse(right, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, rightNumber),
                                    leftNumber.CompareTo(rightNumber),
                                    String.Compare(left, right, StringComparison.InvariantCultureIgnoreCase))
                Select Case op
                    Case "=", "==" : holds = comparison = 0
                    Case "<>", "!=" : holds = comparison <> 0
                    Case "<" : holds = comparison < 0
                    Case ">" : holds = comparison > 0
                    Case "<=" : holds = comparison <= 0
                    Case ">=" : holds = comparison >= 0
                End Select
                Return True
            Next

            ' With no operator the condition is a single value. A number holds when it is not 0,
            ' so "0.0" fails. Other text holds when it is non-empty and is not False in any case,
            ' so "no" holds.
            Dim value As String = Nothing
            If Not GetValue(condition, value) Then Return False
            Dim number As Double
            holds = If(Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number),
                       number <> 0,
                       value > "" AndAlso Not value.Equals("False", StringComparison.OrdinalIgnoreCase))
            Return True
        End Function

        ''' <summary>The operator's position outside quotes and brackets, or -1.</summary>
        Private Shared Function FindOperator(condition As String, op As String) As Integer
            ' A double quote toggles quoting and brackets change depth, and a match counts only
            ' outside both. In the condition "a=b" = x, the quoted = is skipped and the = at
            ' position 6 is found.
            Dim depth = 0
            Dim quoted = False
            For i = 0 To condition.Length - op.Length
                Select Case condition(i)
                    Case ControlChars.Quote : quoted = Not quoted
                    Case "("c, "["c : depth += 1
                    Case ")"c, "]"c : depth -= 1
                    Case Else
                        If Not quoted AndAlso depth = 0 AndAlso String.CompareOrdinal(condition, i, op, 0, op.Length) = 0 Then Return i
                End Select
            Next
            Return -1
        End Function

        Private Function GetValue(item As String, ByRef value As String) As Boolean
            item = item.Trim()
            ' Text in double quotes is taken literally, without the callback. So a quoted 0 still
            ' parses as the number 0 and fails as a single value.
            If item.Length >= 2 AndAlso item.StartsWith("""") AndAlso item.EndsWith("""") Then
                value = item.Substring(1, item.Length - 2)
                Return True
            End If
            Dim e As New CancelEventArgs
            Dim result = If(GetValueCallback Is Nothing, item, GetValueCallback(item, e))
            If e.Cancel Then Return Fail($"Aborted at {item}")
            ' Invariant culture turns a Double 1.5 from the callback into "1.5", which parses back
            ' as a number; a Nothing result becomes empty text.
            value = If(Convert.ToString(result, Globalization.CultureInfo.InvariantCulture), "")
            Return True
        End Function

    End Class
End Namespace
