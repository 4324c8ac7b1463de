' Describes one column of a temporary table: its database type, whether it is written on insert or
' update, and where its values come from. Setting Formula clears the previous source and calls
' ParseFormula, which recognises an RTD call, a DDE link or a named internal formula and fills
' ProgID and Strings, or InternalFormula. rdCell relies on InternalFormula for calculated values
' and on GetNumberFormat to parse numeric text. Shared fields hold configuration settings and the
' formula dictionary for all columns once they are first read.
Imports System.Globalization

''' <summary>
''' Represents a database column in a temporary database table.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name} {Index} {OrdinalPosition} {DataType} {ColumnType} {DbType}")> _
Class rdColumn

#Region " Declarations "

    Private _Table As rdTable

    Private _Name As String
    Private _OrdinalPosition As Integer
    Private _DataType As String


    Private _Index As Integer

    Private _IsTableField As Boolean
    Private _IsPrimaryKey As Boolean
    Private _IsIdentity As Boolean
    Private _IsNullable As Boolean
    Private _IsDisabled As Boolean
    Private _HasDefaultValue As Boolean

    Private _InternalFormula As Func(Of rdCell, Object)
    Private _IsRtdField As Boolean
    Private _IsDdeField As Boolean

    Private _ColumnType As String
    ''' <summary>
    ''' Stays Object until ColumnType maps it; rdCell.DbValue converts only for the numeric, date
    ''' and time types.
    ''' </summary>
    Private _DbType As System.Data.DbType = System.Data.DbType.Object

    Private Shared typeHelper As New DbTypeHelperSystem


    Private _Formula As String


    Private _ProgID As String
    ''' <summary>
    ''' The arguments after the ProgID: for RTD, the topic strings; for DDE, the two parts of the
    ''' link. GetSourceColumns scans them for bracketed names.
    ''' </summary>
    Private _Strings() As Object
    ''' <summary>
    ''' Shared by all columns and read from the TwsUserName setting on the first DDE formula whose
    ''' ProgID is "S".
    ''' </summary>
    Private Shared TwsUserName As String
    ''' <summary>
    ''' Built on first use by ParseInternalFormula; keys match case-insensitively.
    ''' </summary>
    Friend Shared InternalFormulas As Dictionary(Of String, Func(Of rdCell, Object))
    ''' <summary>
    ''' Per-column cache, filled by the first GetNumberFormat call and reused afterwards.
    ''' </summary>
    Private NumberFormatProvider As IFormatProvider
    ''' <summary>
    ''' Shared; both separators are loaded together the first time a column on a TOS server needs a
    ''' number format.
    ''' </summary>
    Private Shared TosDecimalSeparator As String
    Private Shared TosGroupSeparator As String

#End Region

#Region " Initialize "

    ''' <summary>
    ''' Copies the column definition but not Table, Index, IsDisabled, HasDefaultValue or the cached
    ''' number format, which stay at their defaults until set. Strings gets a new array holding the
    ''' same elements.
    ''' </summary>
    Friend Function Clone() As rdColumn

        Dim Column As New rdColumn

        Column._Name = Me._Name
        Column._OrdinalPosition = Me._OrdinalPosition
        Column._DataType = Me._DataType

        Column._IsTableField = Me._IsTableField
        Column._IsPrimaryKey = Me._IsPrimaryKey
        Column._IsIdentity = Me._IsIdentity
        Column._IsNullable = Me._IsNullable

        Column._IsRtdField = Me._IsRtdField
        Column._IsDdeField = Me._IsDdeField

        Column._ColumnType = Me._ColumnType
        Column._DbType = Me._DbType

        Column._Formula = Me._Formula
        Column._ProgID = Me._ProgID
        Column._InternalFormula = Me._InternalFormula

        If Me.Strings IsNot Nothing Then
            ReDim Column.Strings(Me.Strings.Length - 1)
            Array.Copy(Me.Strings, 0, Column.Strings, 0, Me.Strings.Length)
        End If

        Return Column

    End Function

#End Region

#Region " Public Properties "


    Friend Property Table() As rdTable
        Get
            Return _Table
        End Get
        Set(ByVal Value As rdTable)
            _Table = Value
        End Set
    End Property

    Friend Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Friend Property OrdinalPosition() As Integer
        Get
            Return _OrdinalPosition
        End Get
        Set(ByVal Value As Integer)
            _OrdinalPosition = Value
        End Set
    End Property

    Friend Property DataType() As String
        Get
            Return _DataType
        End Get
        Set(ByVal Value As String)
            _DataType = Value
        End Set
    End Property

    Friend Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal Value As Integer)
            _Index = Value
        End Set
    End Property

    Friend Property IsTableField() As Boolean
        Get
            Return _IsTableField
        End Get
        Set(ByVal Value As Boolean)
            _IsTableField = Value
        End Set
    End Property

    Friend Property IsPrimaryKey() As Boolean
        Get
            Return _IsPrimaryKey
        End Get
        Set(ByVal Value As Boolean)
            _IsPrimaryKey = Value
        End Set
    End Property

    Friend Property IsIdentity() As Boolean
        Get
            Return _IsIdentity
        End Get
        Set(ByVal Value As Boolean)
            _IsIdentity = Value
        End Set
    End Property

    Friend Property IsNullable() As Boolean
        Get
            Return _IsNullable
        End Get
        Set(ByVal Value As Boolean)
            _IsNullable = Value
        End Set
    End Property

    Friend Property IsDisabled() As Boolean
        Get
            Return _IsDisabled
        End Get
        Set(ByVal Value As Boolean)
            _IsDisabled = Value
        End Set
    End Property

    Friend Property HasDefaultValue() As Boolean
        Get
            Return _HasDefaultValue
        End Get
        Set(ByVal Value As Boolean)
            _HasDefaultValue = Value
        End Set
    End Property

    Friend Property InternalFormula() As Func(Of rdCell, Object)
        Get
            Return _InternalFormula
        End Get
        Set(ByVal Value As Func(Of rdCell, Object))
            _InternalFormula = Value
        End Set
    End Property

    Friend ReadOnly Property IsCalculatedField() As Boolean
        Get
            ' True only when the formula matched an entry in InternalFormulas.
            Return (Me.InternalFormula IsNot Nothing)
        End Get
    End Property

    Friend ReadOnly Property IsRtdField() As Boolean
        Get
            Return _IsRtdField
        End Get
    End Property

    Friend ReadOnly Property IsDdeField() As Boolean
        Get
            Return _IsDdeField
        End Get
    End Property

    Friend ReadOnly Property IsInsertable() As Boolean
        Get
            ' A column is written on insert only if it is a real table field, is not an identity,
            ' and has a value source: primary key, default, DDE, RTD or formula. A plain column
            ' with none of these is left out.
            If (Me.IsPrimaryKey _
                    OrElse Me.HasDefaultValue _
                    OrElse Me.IsDdeField _
                    OrElse Me.IsRtdField _
                    OrElse Me.IsCalculatedField) _
                AndAlso (Me.IsIdentity = False AndAlso Me.IsTableField) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property IsUpdateable() As Boolean
        Get
            ' Updates take the insertable columns except the primary key.
            If (Me.IsInsertable AndAlso Me.IsPrimaryKey = False) Then
                Return True
            End If
            Return False
        End Get
    End Property


    Friend Property ColumnType() As String
        Get
            Return _ColumnType
        End Get
        Set(ByVal Value As String)
            _ColumnType = Value
            ' DataType must be set before ColumnType for the time fallback: when the helper maps
            ' the type to Object and DataType is "time", DbType becomes Time.
            Me.DbType = typeHelper.GetDbType(Value)
            If (Me.DbType = System.Data.DbType.Object AndAlso String.Equals(Me.DataType, "time", StringComparison.OrdinalIgnoreCase)) Then
                Me.DbType = System.Data.DbType.Time
            End If
        End Set
    End Property

    Friend Property DbType() As System.Data.DbType
        Get
            Return _DbType
        End Get
        Set(ByVal Value As System.Data.DbType)
            _DbType = Value
        End Set
    End Property

    Friend Property Formula() As String
        Get
            Return _Formula
        End Get
        Set(ByVal Value As String)
            'Nothing parsed yet
            _Formula = Nothing
            ' Every parsed result is cleared first, so a new formula keeps nothing from the old
            ' one. An empty value leaves the column with no source.
            _IsRtdField = False
            _IsDdeField = False
            Me.ProgID = Nothing
            Me.Strings = Nothing
            Me.InternalFormula = Nothing
            If String.IsNullOrEmpty(Value) Then Return
            'Parse value
            _Formula = Value.Trim
            ParseFormula()
        End Set
    End Property

    Friend Property ProgID() As String
        Get
            Return _ProgID
        End Get
        Set(ByVal Value As String)
            _ProgID = Value
        End Set
    End Property

    Friend Property Strings() As Object()
        Get
            Return _Strings
        End Get
        Set(ByVal value As Object())
            _Strings = value
        End Set
    End Property

#End Region

    Friend Sub ParseFormula()
        ' Order matters. The DDE test accepts any text starting with "=" that has a "|" before a
        ' "!", so RTD is tried first. Internal names such as "=NOW()" contain neither pattern and
        ' reach the third test. Passing the properties ByRef writes the parsed parts back into
        ' them.
        If ParseRtdFormula(Formula, Me.ProgID, Me.Strings) Then
            _IsRtdField = True
        ElseIf ParseDdeFormula(Formula, Me.ProgID, Me.Strings) Then
            _IsDdeField = True
        ElseIf ParseInternalFormula(Formula, Me.InternalFormula) Then
            'Ok took care of everything
        Else
            AppMessage.Add(Me, "Unknown formula {1} in the column {0}", Name, Formula)
        End If
    End Sub


    ''' <summary>
    ''' Example: =RTD("my.server",,"LAST","X") gives progID "my.server" and strings {"LAST","X"}.
    ''' </summary>
    Friend Shared Function ParseRtdFormula(ByVal formula As String, ByRef progID As String, ByRef strings As Object()) As Boolean

        If String.IsNullOrEmpty(formula) Then Return False
        If formula.StartsWith("=RTD(", StringComparison.OrdinalIgnoreCase) = False OrElse formula.EndsWith(")", StringComparison.OrdinalIgnoreCase) = False Then Return False

        Dim separator As Char
        Dim c1 As Integer = formula.IndexOf(","c)
        Dim c2 As Integer = formula.IndexOf(";"c)
        ' The comma is the separator when it appears before any semicolon; otherwise the semicolon
        ' is used.
        If c1 > 0 AndAlso (c2 < 0 OrElse c1 < c2) Then
            separator = ","c
        Else
            separator = ";"c
        End If

        ' Strips "=RTD(" and the closing parenthesis, leaving only the argument list.
        Dim tmpFormula = formula.Substring(5, formula.Length - 6).Trim()

        Dim tmpStrings = tmpFormula.Split(New Char() {separator}, StringSplitOptions.None)
        ' At least three parts are needed: ProgID, server and one topic.
        If tmpStrings.Length < 3 Then Return False

        For s = 0 To tmpStrings.Length - 1
            If String.IsNullOrEmpty(tmpStrings(s)) Then Continue For
            tmpStrings(s) = tmpStrings(s).Trim
            If tmpStrings(s).StartsWith("""", StringComparison.Ordinal) AndAlso tmpStrings(s).EndsWith("""", StringComparison.Ordinal) Then
                tmpStrings(s) = tmpStrings(s).Substring(1, tmpStrings(s).Length - 2)
            End If
        Next

        'Is first field the ProgID
        If String.IsNullOrEmpty(tmpStrings(0)) Then Return False
        'and the second field the remote server
        If String.IsNullOrEmpty(tmpStrings(1)) = False Then Return False
        progID = tmpStrings(0)
        ' The upper bound Length - 3 gives Length - 2 elements, the parts after the ProgID and the
        ' server.
        ReDim strings(tmpStrings.Length - 2 - 1)
        Array.Copy(tmpStrings, 2, strings, 0, tmpStrings.Length - 2)

        Return True

    End Function

    ''' <summary>
    ''' Example: =SRV|'A B'!C gives progID "SRV", strings(0) "A B" and strings(1) "C"; single quotes
    ''' around either part are removed.
    ''' </summary>
    Friend Shared Function ParseDdeFormula(ByVal formula As String, ByRef progID As String, ByRef strings As Object()) As Boolean

        If String.IsNullOrEmpty(formula) Then Return False
        If formula.StartsWith("=", StringComparison.Ordinal) = False Then Return False
        Dim iMark As Integer = formula.IndexOf("|"c)
        Dim iExclamation As Integer = formula.IndexOf("!"c)
        ' Both marks must exist and "|" must come before "!"; otherwise the text is not a DDE
        ' link.
        If iMark <= 0 OrElse iExclamation <= 0 OrElse iMark > iExclamation Then Return False

        progID = formula.Substring(1, iMark - 1)

        ' A ProgID of exactly "S" gets the configured user name appended; the default is empty,
        ' which leaves "S" unchanged.
        If String.Equals(progID, "S") Then
            If TwsUserName Is Nothing Then
                TwsUserName = ConfigurationHelper.GetAppSettingsString("TwsUserName", String.Empty)
            End If
            progID &= TwsUserName
        End If

        Dim item = formula.Substring(iMark + 1, iExclamation - iMark - 1)
        Dim topic = formula.Substring(iExclamation + 1)

        If String.IsNullOrEmpty(item) = False AndAlso item.Length > 1 AndAlso _
            item.StartsWith("'", StringComparison.Ordinal) AndAlso item.EndsWith("'", StringComparison.Ordinal) Then
            item = item.Substring(1, item.Length - 2)
        End If

        If String.IsNullOrEmpty(topic) = False AndAlso topic.Length > 1 AndAlso _
            topic.StartsWith("'", StringComparison.Ordinal) AndAlso topic.EndsWith("'", StringComparison.Ordinal) Then
            topic = topic.Substring(1, topic.Length - 2)
        End If

        ReDim strings(1)
        strings(0) = item
        strings(1) = topic
        Return True

    End Function

    ''' <summary>
    ''' Fills the shared dictionary once; after that, the lookup matches the whole trimmed formula
    ''' text.
    ''' </summary>
    Friend Shared Function ParseInternalFormula(ByVal formula As String, ByRef internalFormula As Func(Of rdCell, Object)) As Boolean

        If String.IsNullOrEmpty(formula) Then Return False
        If formula.StartsWith("=", StringComparison.Ordinal) = False Then Return False

        If InternalFormulas Is Nothing Then
            InternalFormulas = New Dictionary(Of String, Func(Of rdCell, Object))(StringComparer.OrdinalIgnoreCase)
            InternalFormulas.Add("=TIMESTAMP()", AddressOf rdFormula.GetUtcNow)
            InternalFormulas.Add("=UTCNOW()", AddressOf rdFormula.GetUtcNow)
            InternalFormulas.Add("=NOW()", AddressOf rdFormula.GetNow)
            InternalFormulas.Add("=TABLENOW()", AddressOf rdFormula.GetTableNow)

            InternalFormulas.Add("=DATETIME()", AddressOf rdFormula.GetDateTime)
            InternalFormulas.Add("=DATETIME0()", AddressOf rdFormula.GetDateTime0)
            InternalFormulas.Add("=DATETIME1()", AddressOf rdFormula.GetDateTime1)
            InternalFormulas.Add("=DATETIME5()", AddressOf rdFormula.GetDateTime5)
            InternalFormulas.Add("=DATETIME10()", AddressOf rdFormula.GetDateTime10)
            InternalFormulas.Add("=DATETIME15()", AddressOf rdFormula.GetDateTime15)
            InternalFormulas.Add("=DATETIME20()", AddressOf rdFormula.GetDateTime20)
            InternalFormulas.Add("=DATETIME60()", AddressOf rdFormula.GetDateTime60)

            InternalFormulas.Add("=DATE()", AddressOf rdFormula.GetDate)

            InternalFormulas.Add("=TIME()", AddressOf rdFormula.GetTime)
            InternalFormulas.Add("=TIME0()", AddressOf rdFormula.GetTime0)
            InternalFormulas.Add("=TIME1()", AddressOf rdFormula.GetTime1)
            InternalFormulas.Add("=TIME5()", AddressOf rdFormula.GetTime5)
            InternalFormulas.Add("=TIME10()", AddressOf rdFormula.GetTime10)
            InternalFormulas.Add("=TIME15()", AddressOf rdFormula.GetTime15)
            InternalFormulas.Add("=TIME20()", AddressOf rdFormula.GetTime20)
            InternalFormulas.Add("=TIME60()", AddressOf rdFormula.GetTime60)
        End If

        ' Only an exact match, ignoring case, succeeds: "=now()" matches, but "=NOW( )" does not.
        If InternalFormulas.TryGetValue(formula, internalFormula) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Chooses separators from the first value it sees and caches them for the column, so later
    ''' values are read the same way even if their shape differs.
    ''' </summary>
    Friend Function GetNumberFormat(ByVal value As String) As IFormatProvider

        If NumberFormatProvider IsNot Nothing Then Return NumberFormatProvider

        Dim f As IFormatProvider = Nothing
        Dim i = value.IndexOf("."c)
        Dim j = value.IndexOf(","c)

        ' Columns on a TOS server use the configured separators, by default "," for decimals and a
        ' space for groups, whatever the text looks like.
        If String.Equals(Table.Server.ProgID, "TOS", StringComparison.OrdinalIgnoreCase) Then
            If TosDecimalSeparator Is Nothing Then
                TosDecimalSeparator = ConfigurationHelper.GetAppSettingsString("TosDecimalSeparator", ",")
                TosGroupSeparator = ConfigurationHelper.GetAppSettingsString("TosGroupSeparator", " ")
            End If
            f = New NumberFormatInfo() With {.NumberDecimalSeparator = TosDecimalSeparator, .NumberGroupSeparator = TosGroupSeparator}

        ElseIf i < 0 AndAlso j < 0 Then
            Return CultureInfo.InvariantCulture
        ElseIf i > 0 AndAlso j > 0 Then
            If i > j Then
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = ","}
            Else
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = "."}
            End If
        ElseIf i > 0 Then
            ' Several dots mean "." is grouping. A single dot not followed by exactly three
            ' characters, as in "12.5", is the decimal separator.
            If i <> value.LastIndexOf("."c) Then
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = "."}
            ElseIf i <> value.Length - 4 Then
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = ","}
            ElseIf Me._IsDdeField Then
                Dim formatInfo = CultureInfo.CurrentCulture.NumberFormat
                If formatInfo.NumberDecimalSeparator = "." Then
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                ElseIf formatInfo.NumberGroupSeparator = "." Then
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                Else
                    formatInfo = CultureInfo.InvariantCulture.NumberFormat
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                End If
            Else
                Dim formatInfo = CultureInfo.InvariantCulture.NumberFormat
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
            End If
        Else
            If j <> value.LastIndexOf(","c) Then
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = "."}
            ElseIf j <> value.Length - 4 Then
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = "."}
            ElseIf Me._IsDdeField Then
                Dim formatInfo = CultureInfo.CurrentCulture.NumberFormat
                If formatInfo.NumberDecimalSeparator = "," Then
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                ElseIf formatInfo.NumberGroupSeparator = "," Then
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                Else
                    formatInfo = CultureInfo.InvariantCulture.NumberFormat
                    f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
                End If
            Else
                Dim formatInfo = CultureInfo.InvariantCulture.NumberFormat
                f = New NumberFormatInfo() With {.NumberDecimalSeparator = formatInfo.NumberDecimalSeparator, .NumberGroupSeparator = formatInfo.NumberGroupSeparator}
            End If
        End If

        Dim formatInfo2 = DirectCast(f, NumberFormatInfo)
        ' NumberStyles.Any lets Double.TryParse read currency formats, so the currency separators
        ' are set to match the number separators.
        formatInfo2.CurrencyDecimalSeparator = formatInfo2.NumberDecimalSeparator
        formatInfo2.CurrencyGroupSeparator = formatInfo2.NumberGroupSeparator

        Me.NumberFormatProvider = f
        Return Me.NumberFormatProvider

    End Function

    ''' <summary>
    ''' Adds every name found in square brackets in Strings to the list, so "[Bid]-[Ask]" adds "Bid"
    ''' and "Ask". Duplicates are added as they appear.
    ''' </summary>
    Friend Sub GetSourceColumns(ByVal list As ICollection(Of String))

        If Me.Strings Is Nothing Then Return
        Dim s1, s2 As Integer
        Dim s As String
        For Each value In Me.Strings
            s = CStr(value)
            If String.IsNullOrEmpty(s) Then Continue For
            s1 = s.IndexOf("["c)
            s2 = s.IndexOf("]"c)
            ' Each search starts after the last closing bracket, so the scan moves forward and
            ' stops when no further pair is found.
            Do While s1 >= 0 AndAlso s2 > s1
                list.Add(s.Substring(s1 + 1, s2 - s1 - 1))
                s1 = s.IndexOf("["c, s2 + 1)
                s2 = s.IndexOf("]"c, s2 + 1)
            Loop
        Next

    End Sub

End Class
