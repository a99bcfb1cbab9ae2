Namespace Global.TorneLix.DataSetLibrary

    ''' <summary>
    ''' Typed DataSet for a reply of the claims reception service, written by hand. It has no XML
    ''' namespace, so that Merge of a reply read with DataSet.ReadXml finds the table by its name.
    ''' </summary>
    Public Class ResponseDataSet
        Inherits DataSet

        ''' <summary>
        ''' One table instance is created with the DataSet and kept for its lifetime. The
        ''' ShoriKekkaJouhou property hands out this same instance.
        ''' </summary>
        Private ReadOnly _shoriKekkaJouhou As New ShoriKekkaJouhouDataTable

        Public Sub New()
            ' Adding the table here registers it under its name, so a Merged reply finds a table
            ' to fill.
            Tables.Add(_shoriKekkaJouhou)
        End Sub

        Public ReadOnly Property ShoriKekkaJouhou As ShoriKekkaJouhouDataTable
            Get
                Return _shoriKekkaJouhou
            End Get
        End Property

        Public Class ShoriKekkaJouhouDataTable
            Inherits DataTable

            Public Sub New()
                ' This name must equal the reply's element name, since Merge pairs tables by name.
                MyBase.New("ShoriKekkaJouhou")
                ' All three columns hold strings and allow DBNull. A reply row that omits an
                ' element leaves that column DBNull.
                Columns.Add("KekkaCode", GetType(String))
                Columns.Add("MessageId", GetType(String))
                Columns.Add("MessageNaiyou", GetType(String))
            End Sub

            ''' <summary>
            ''' Rows are built through NewRowFromBuilder, so the cast holds. An index past the last
            ''' row throws IndexOutOfRangeException.
            ''' </summary>
            Default Public ReadOnly Property Item(index As Integer) As ShoriKekkaJouhouRow
                Get
                    Return CType(Rows(index), ShoriKekkaJouhouRow)
                End Get
            End Property

            Public Function NewShoriKekkaJouhouRow() As ShoriKekkaJouhouRow
                ' The row is created detached. It joins the table only through
                ' AddShoriKekkaJouhouRow.
                Return CType(NewRow(), ShoriKekkaJouhouRow)
            End Function

            Public Sub AddShoriKekkaJouhouRow(row As ShoriKekkaJouhouRow)
                Rows.Add(row)
            End Sub

            ''' <summary>
            ''' NewRow, ReadXml and Merge all create rows through this override, which is what keeps
            ''' every row in the table a ShoriKekkaJouhouRow.
            ''' </summary>
            Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
                Return New ShoriKekkaJouhouRow(builder)
            End Function

            ''' <summary>
            ''' Tells DataTable the row type it should use when it builds arrays of rows.
            ''' </summary>
            Protected Overrides Function GetRowType() As Type
                Return GetType(ShoriKekkaJouhouRow)
            End Function
        End Class

        Public Class ShoriKekkaJouhouRow
            Inherits DataRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property KekkaCode As String
                Get
                    ' VB's CType of DBNull to String throws InvalidCastException. Only MessageId
                    ' and MessageNaiyou have Is...Null checks to call first.
                    Return CType(Me("KekkaCode"), String)
                End Get
                Set(value As String)
                    Me("KekkaCode") = value
                End Set
            End Property

            Public Property MessageId As String
                Get
                    Return CType(Me("MessageId"), String)
                End Get
                Set(value As String)
                    Me("MessageId") = value
                End Set
            End Property

            Public Property MessageNaiyou As String
                Get
                    Return CType(Me("MessageNaiyou"), String)
                End Get
                Set(value As String)
                    Me("MessageNaiyou") = value
                End Set
            End Property

            ''' <summary>
            ''' A reply row that carries only KekkaCode, with no MessageId element, answers True
            ''' here and in IsMessageNaiyouNull.
            ''' </summary>
            Public Function IsMessageIdNull() As Boolean
                Return IsNull("MessageId")
            End Function

            Public Function IsMessageNaiyouNull() As Boolean
                Return IsNull("MessageNaiyou")
            End Function
        End Class
    End Class
End Namespace
