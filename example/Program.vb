''' <summary>
''' The host's part, and no more: logs on to a database through GAXL, then reads one command a
''' line from standard input, calls the connector and prints the result plainly.
''' Usage: SAPConsAccess.Example.exe DATABASE USER PASSWORD
''' </summary>
Module Program

    Function Main(ByVal aArgs As String()) As Integer
        ' Returns 2 when fewer than three arguments are given and 1 when the logon fails. Any
        ' later exit returns 0, whether input ended or quit was read, and errors raised by single
        ' commands do not change it.
        If aArgs.Length < 3 Then
            Console.Error.WriteLine("usage: SAPConsAccess.Example.exe DATABASE USER PASSWORD")
            Return 2
        End If
        Dim lConnector As ISAPConsConnector = New SAPConsAccess.GAXL
        Dim lLogon As New CLogonData With {.SystemId = aArgs(0), .User = aArgs(1), .Password = aArgs(2)}
        ' The logon can fail in two ways, by returning False or by throwing, and both end the
        ' program with code 1 before any command is read. The first argument goes in as SystemId,
        ' the second as User and the third as Password.
        Try
            If Not lConnector.Logon(lLogon) Then
                Console.WriteLine("ERROR: logon failed")
                Return 1
            End If
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("logged on as " & aArgs(1))

        ' Console.ReadLine gives Nothing at the end of input, and that ends the loop. A blank line
        ' or a line of only spaces splits into no words and is skipped. Words are split on single
        ' spaces only, so a tab stays inside a word and a value cannot contain a space.
        Dim lLine As String = Console.ReadLine()
        While lLine IsNot Nothing
            Dim lWords As String() = lLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If lWords.Length > 0 Then
                ' quit calls the connector's Quit before leaving the loop. When input simply ends,
                ' the loop is left without calling Quit.
                If lWords(0) = "quit" Then
                    lConnector.Quit()
                    Exit While
                End If
                ' An error in one command is printed as ERROR with its message, and reading goes
                ' on with the next line. This includes a missing word (IndexOutOfRangeException),
                ' a bad enum, Boolean or number word, and anything the connector throws.
                Try
                    RunCommand(lConnector, lWords)
                Catch ex As Exception
                    Console.WriteLine("ERROR: " & ex.Message)
                End Try
            End If
            lLine = Console.ReadLine()
        End While
        Return 0
    End Function

    ''' <summary>
    ''' Dispatches on the first word and reads every later word by its position. Too few words throw
    ''' IndexOutOfRangeException, which Main reports. Extra words are ignored, except where
    ''' Bindings, Vectors or Data are given a start index and take every word from there to the end.
    ''' </summary>
    Private Sub RunCommand(ByVal aConnector As ISAPConsConnector, ByVal aWords As String())
        Select Case aWords(0)
            Case "aspects"
                For Each lAspect As CAspectInstance In aConnector.AspectList()
                    Console.WriteLine(lAspect.AspectID & vbTab & lAspect.AspectDescription)
                Next
            Case "aspect"
                Dim lAspect As CAspectInstance = aConnector.Aspect(aWords(1))
                Console.WriteLine(lAspect.AspectID & vbTab & lAspect.AspectDescription)
            Case "chars"
                For Each lChar As CCharDefinition In aConnector.AspectDefinitionList(aWords(1))
                    Console.WriteLine(lChar.CharId & vbTab & lChar.Description & vbTab & "summable=" & lChar.IsSummable)
                Next
            Case "depchars"
                ' Enum.Parse ignores case here, so any spelling of a UsageType member name is
                ' accepted. A numeric word is also accepted, and a word that is neither a member
                ' name nor a number throws ArgumentException.
                Dim lUsage As UsageType = CType([Enum].Parse(GetType(UsageType), aWords(3), True), UsageType)
                For Each lDepChar As String In aConnector.DependantChar(aWords(1), aWords(2), lUsage)
                    Console.WriteLine(lDepChar)
                Next
            Case "values"
                ' For values, sets, hiers and attribs, every word from the fourth on is a
                ' CHAR=VALUE binding. values and setvalues ask for texts as TextType.Name.
                PrintValues(aConnector.CharValueList(aWords(1), aWords(2), Bindings(aWords, 3), TextType.Name))
            Case "sets"
                PrintValues(aConnector.CharSetList(aWords(1), aWords(2), Bindings(aWords, 3)))
            Case "hiers"
                PrintValues(aConnector.CharHierarchyList(aWords(1), aWords(2), Bindings(aWords, 3)))
            Case "attribs"
                PrintValues(aConnector.CharAttributeList(aWords(1), aWords(2), Bindings(aWords, 3)))
            Case "setvalues"
                PrintValues(aConnector.SetValues(aWords(1), aWords(2), aWords(3), Bindings(aWords, 4), TextType.Name))
            Case "attrvalue"
                Console.WriteLine(aConnector.AttributeValue(aWords(1), aWords(2), aWords(3), aWords(4), Bindings(aWords, 5)))
            Case "hiervalues"
                For Each lNode As CHryValue In aConnector.HierarchyValues(aWords(1), aWords(2), aWords(3), Bindings(aWords, 4), TextType.Name)
                    ' Each hierarchy level indents two spaces, so HierLevel 2 gives four. An entry
                    ' that is not a leaf gets a tab and (node) after its description.
                    Console.WriteLine(New String(" "c, 2 * lNode.HierLevel) & lNode.Value & vbTab & lNode.ValueDesc & If(lNode.IsLeaf, "", vbTab & "(node)"))
                Next
            Case "getdata"
                Dim lSign As SignHandlingType = CType([Enum].Parse(GetType(SignHandlingType), aWords(2), True), SignHandlingType)
                ' getdata reads the sign handling from the third word and a Boolean from the
                ' fourth. Boolean.Parse takes True or False in any case. Vectors are read from the
                ' fifth word on.
                Dim lResult As CGetDataResult = aConnector.GetData(aWords(1), lSign, Boolean.Parse(aWords(3)), Vectors(aWords, 4))
                ' Cells print sorted by row and then by column, whatever order the connector
                ' returns them in.
                For Each lCell As CDataInstance In lResult.Data.OrderBy(Function(p) p.Row).ThenBy(Function(p) p.Column)
                    Console.WriteLine(lCell.Row & "," & lCell.Column & "=" & Scaled(lCell.Value, lCell.DecimalPlaces) & " " & lCell.Unit)
                Next
                ' Exception is plain text, and cells already printed stay printed when it is set.
                If Not String.IsNullOrEmpty(lResult.Exception) Then
                    Console.WriteLine("ERROR: " & lResult.Exception)
                End If
            Case "setdata"
                Dim lSign As SignHandlingType = CType([Enum].Parse(GetType(SignHandlingType), aWords(3), True), SignHandlingType)
                ' Vectors and Data both scan from the sixth word. Vectors takes the words with a
                ' colon and Data takes the rest, so vectors and cells can be mixed in any order. A
                ' word that starts with a colon is taken by neither. The update mode is always
                ' Unconditional.
                PrintResult(aConnector.SetData(aWords(1), Boolean.Parse(aWords(2)), lSign, Boolean.Parse(aWords(4)), Vectors(aWords, 5), Data(aWords, 5), UpdateModeType.Unconditional))
            Case "updateable"
                PrintResult(aConnector.Updateable(aWords(1), Vectors(aWords, 2)))
            Case "docu"
                Dim lDocu As CDocuInstance = aConnector.Documentation()
                Console.WriteLine("database" & vbTab & lDocu.Database)
                Console.WriteLine("user" & vbTab & lDocu.User)
                Console.WriteLine("version" & vbTab & lDocu.Version)
                Console.WriteLine("dbversion" & vbTab & lDocu.DbVersion)
                Console.WriteLine("querydate" & vbTab & lDocu.QueryDate)
            Case "text"
                Console.WriteLine(aConnector.GetProgramText(aWords(1)))
            Case Else
                Console.WriteLine("ERROR: unknown command " & aWords(0))
        End Select
    End Sub

    Private Sub PrintValues(ByVal aValues As IEnumerable(Of CValue))
        For Each lValue As CValue In aValues
            Console.WriteLine(lValue.Id & vbTab & lValue.Text)
        Next
    End Sub

    ''' <summary>The bindings CHAR=VALUE from word aFirst on.</summary>
    Private Function Bindings(ByVal aWords As String(), ByVal aFirst As Integer) As List(Of CCharIdValueId)
        Dim lResult As New List(Of CCharIdValueId)
        For lIndex As Integer = aFirst To aWords.Length - 1
            ' A word without = makes lPair(1) throw IndexOutOfRangeException. Parts after a second
            ' = are dropped, so A=B=C binds A to B.
            Dim lPair As String() = aWords(lIndex).Split("="c)
            lResult.Add(New CCharIdValueId With {.CharId = lPair(0), .ValueId = lPair(1)})
        Next
        Return lResult
    End Function

    ''' <summary>
    ''' The vectors DIR:CHAR=VALUE[;set][;node][;hier=H][;parent=P][;compound=C][;ignore] from word
    ''' aFirst on; DIR is F (fixed), X or Y. Words without a colon are skipped.
    ''' </summary>
    Private Function Vectors(ByVal aWords As String(), ByVal aFirst As Integer) As List(Of CVector)
        Dim lResult As New List(Of CVector)
        For lIndex As Integer = aFirst To aWords.Length - 1
            ' lColon > 0 needs at least one character before the colon. A DIR other than X or Y,
            ' including F, gives DirectionType.None.
            Dim lColon As Integer = aWords(lIndex).IndexOf(":"c)
            If lColon > 0 Then
                ' Example: X:MONTH=01;hier=H1;set gives CharId MONTH, ValueId 01, Direction X,
                ' HierId H1 and IsSet True.
                Dim lParts As String() = aWords(lIndex).Substring(lColon + 1).Split(";"c)
                Dim lPair As String() = lParts(0).Split("="c)
                Dim lVector As New CVector With {.CharId = lPair(0), .ValueId = lPair(1)}
                Select Case aWords(lIndex).Substring(0, lColon)
                    Case "X"
                        lVector.Direction = DirectionType.X
                    Case "Y"
                        lVector.Direction = DirectionType.Y
                    Case Else
                        lVector.Direction = DirectionType.None
                End Select
                For Each lOption As String In lParts.Skip(1)
                    Dim lKeyValue As String() = lOption.Split("="c)
                    ' An option name that is not listed is ignored. hier, parent or compound
                    ' without =VALUE throws IndexOutOfRangeException.
                    Select Case lKeyValue(0)
                        Case "set"
                            lVector.IsSet = True
                        Case "node"
                            lVector.IsNode = True
                        Case "ignore"
                            lVector.CanIgnore = True
                        Case "hier"
                            lVector.HierId = lKeyValue(1)
                        Case "parent"
                            lVector.ParentCharId = lKeyValue(1)
                        Case "compound"
                            lVector.CompoundChar = lKeyValue(1)
                    End Select
                Next
                lResult.Add(lVector)
            End If
        Next
        Return lResult
    End Function

    ''' <summary>A value scaled by 10 ^ aDecimals, as text.</summary>
    Private Function Scaled(ByVal aValue As Long, ByVal aDecimals As Integer) As String
        ' Example: Value 12345 with 2 decimals is 12345 / 100 = 123.45. It is formatted as F2 with
        ' a dot as the separator, whatever the current culture.
        Return (aValue / 10 ^ aDecimals).ToString("F" & aDecimals, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The cells ROW,COLUMN=VALUE[,DECIMALS[,UNIT]] from word aFirst on: VALUE is a whole number
    ''' scaled by 10 ^ DECIMALS. Words with a colon (vectors) are skipped.
    ''' </summary>
    Private Function Data(ByVal aWords As String(), ByVal aFirst As Integer) As List(Of CDataInstance)
        Dim lResult As New List(Of CDataInstance)
        For lIndex As Integer = aFirst To aWords.Length - 1
            ' Example: 3,2=12345,2,EUR gives Row 3, Column 2, Value 12345, DecimalPlaces 2 and
            ' Unit EUR. 3,2=7 gives DecimalPlaces 0 and an empty Unit.
            If aWords(lIndex).IndexOf(":"c) < 0 Then
                Dim lPair As String() = aWords(lIndex).Split("="c)
                Dim lCell As String() = lPair(0).Split(","c)
                Dim lValue As String() = lPair(1).Split(","c)
                lResult.Add(New CDataInstance With {.Row = CInt(lCell(0)), .Column = CInt(lCell(1)), .Value = CLng(lValue(0)),
                                                    .DecimalPlaces = If(lValue.Length > 1, CInt(lValue(1)), 0),
                                                    .Unit = If(lValue.Length > 2, lValue(2), String.Empty)})
            End If
        Next
        Return lResult
    End Function

    Private Sub PrintResult(ByVal aResult As CSetDataResult)
        ' Prints the success flag first, then one line per message with its row, column and type,
        ' then any exception text.
        Console.WriteLine(aResult.SuccessFlag.ToString())
        For Each lMessage As CMessageInfo In aResult.Messages
            Console.WriteLine(lMessage.Row & "," & lMessage.Column & " " & lMessage.MessageType.ToString() & ": " & lMessage.Message)
        Next
        If Not String.IsNullOrEmpty(aResult.Exception) Then
            Console.WriteLine("ERROR: " & aResult.Exception)
        End If
    End Sub

End Module
