' Records a points payment that must be voided later as a row in the loyalty failed-points-payment
' table. StorePaymentForLaterVoid asks StorePaymentForLaterVoidSql to build an INSERT statement
' from a request object. It then runs that statement on a database engine that is created for the
' call and configured from INI settings, and throws if the engine reports failure.
Imports System.Text
Imports Calrevel.Data

Namespace PaymentConnector
    Friend Class Database
        ''' <summary>
        ''' Each call gets a fresh engine with its app id set and INI configuration turned on. The
        ''' caller owns the engine and must dispose it, which StorePaymentForLaterVoid does with
        ''' Using.
        ''' </summary>
        Private Shared Function InitDbEngine() As IDcEngine
            Dim dbEnginePL As New DCEngine
            With dbEnginePL
                .AppId = "CALREVEL"
                .UseINI = True
            End With
            Return dbEnginePL
        End Function

        ''' <summary>
        ''' Every request value passes through DCEngine.SQLServerStr before it is spliced into the
        ''' INSERT text, so all values are formatted the same way.
        ''' </summary>
        Private Shared Function SqlServerStr(value As Object) As String
            Return DCEngine.SQLServerStr(value)
        End Function

        Public Shared Sub StorePaymentForLaterVoid(request As StorePaymentsForLaterVoidRequest)
            Dim sql As String = StorePaymentForLaterVoidSql(request)
            Using dbEnginePL As IDcEngine = InitDbEngine()
                ' A False result from Exec becomes an ApplicationException, and the Using block
                ' still disposes the engine.
                If Not (dbEnginePL.Exec(sql)) Then
                    Throw New ApplicationException("Unable to store points payment for later voiding.")
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Carries the values for one row. CinemaTransNo goes into the lgnNumber column and
        ''' PaymentTransNumber goes into strVpmNumber.
        ''' </summary>
        Friend Class StorePaymentsForLaterVoidRequest
            Public Property AppId As String
            Public Property CinemaTransNo As Integer
            Public Property MembershipId As String
            Public Property CardNumber As String
            Public Property PaymentTransNumber As String
        End Class

        Private Shared Function StorePaymentForLaterVoidSql(request As StorePaymentsForLaterVoidRequest) As String
            'Ensure that the following two collections line up in length and order so that youre inserting the correct value into the correct field
            'The boilerplate code afterwards forces this format

            Dim insertSqlDictionary As New Dictionary(Of String, String)
            insertSqlDictionary.Add("FailedPointsPayment_lgnNumber", SqlServerStr(request.CinemaTransNo))
            insertSqlDictionary.Add("FailedPointsPayment_strMembershipId", SqlServerStr(request.MembershipId))
            insertSqlDictionary.Add("FailedPointsPayment_strCardNumber", SqlServerStr(request.CardNumber))
            insertSqlDictionary.Add("FailedPointsPayment_strVpmNumber", SqlServerStr(request.PaymentTransNumber))
            insertSqlDictionary.Add("FailedPointsPayment_strAppId", SqlServerStr(request.AppId))

            ' Both arrays are sized from the dictionary count and filled from the same key/value
            ' pair on each pass, so the Nth column always pairs with the Nth value whatever the
            ' enumeration order; five entries fill indexes 0 to 4.
            Dim queryFields(insertSqlDictionary.Count - 1) As String
            Dim queryValues(insertSqlDictionary.Count - 1) As String
            Dim i As Integer = 0
            For Each kvp In insertSqlDictionary
                queryFields(i) = kvp.Key
                queryValues(i) = kvp.Value
                i += 1
            Next
            'boilerplate code to form insert statement helper
            Dim sb As New Text.StringBuilder
            ' The result has the shape INSERT INTO table (col1, col2, ...) VALUES (v1, v2, ...),
            ' with the column list and the value list each on its own line.
            sb.AppendLine("INSERT INTO dbo.tblLoyaltyFailedPointsPayment (")
            sb.AppendLine(String.Join(", ", queryFields))
            sb.AppendLine(")")
            sb.AppendLine("VALUES (")
            sb.Append(String.Join(", ", queryValues))
            sb.AppendLine(")")
            Return sb.ToString
        End Function
    End Class
End Namespace
