' Shared helpers for the payment connector's two-row string arrays, in which row 0 holds names,
' row 1 holds values and each column is one entry. The lookups scan the columns for a name that
' matches without regard to case. The append routines grow the array's second dimension with ReDim
' Preserve and write new columns at the end. Payment history is flattened into one pipe-delimited
' string and appended as a single output entry, and trace text masks card inputs. Most routines
' swallow their own errors and return a default instead of failing the caller.
Imports Microsoft.VisualBasic.Compatibility

Namespace PaymentConnector
    Module Helpers
        Friend Sub AppendPaymentHistory(ByRef OutputParameters As String(,),
                                        ByVal requestType As String,
                                        ByVal cardNumber As String,
                                        ByVal Amount As Integer,
                                        ByVal MsgID As String,
                                        ByVal MemberID As String,
                                        ByVal TxnNo As String,
                                        ByVal UserId As String,
                                        ByVal Workstation As String,
                                        ByVal ResponseCode As String,
                                        ByVal ResponseDesc As String)
            Dim sHistory As String = String.Empty

            Try
                ' In VB6 format codes, mm after yyyy means month, nn means minutes and hh is the
                ' 24-hour clock, so the stamp is 14 digits ordered from year down to second. Each
                ' field that follows is written as key=value and then a pipe, so the string begins
                ' and ends with |.
                sHistory = "|" & HISTORY_DATETIME & "=" & VB6.Format(Now, "yyyymmddhhnnss") & "|"
                sHistory = sHistory & HISTORY_MSGID & "=" & MsgID & "|"
                sHistory = sHistory & HISTORY_MEMBERID & "=" & MemberID & "|"
                sHistory = sHistory & HISTORY_TXNNO & "=" & TxnNo & "|"
                sHistory = sHistory & HISTORY_USERID & "=" & UserId & "|"
                sHistory = sHistory & HISTORY_WORKSTATION & "=" & Workstation & "|"
                sHistory = sHistory & HISTORY_CARDNO & "=" & cardNumber & "|"
                sHistory = sHistory & HISTORY_AMOUNT & "=" & Amount & "|"
                sHistory = sHistory & HISTORY_TRANSACTIONTYPE & "=" & requestType & "|"
                sHistory = sHistory & HISTORY_RESPONSECODE & "=" & ResponseCode & "|"
                sHistory = sHistory & HISTORY_RESPONSEDESC & "=" & ResponseDesc & "|"

            Catch
                ' Doesn't matter if there was a eror while adding the history
            Finally
                ' This runs in Finally, so an entry is appended even if building the string
                ' failed; it then holds whatever part had been built, possibly an empty string.
                AddToOutputArray(OutputParameters, OUTPARM_HISTORY_DATA, sHistory)
            End Try
        End Sub


        ''' <summary>
        ''' Returns an empty string unless LogType is INPUT in any case and InParms has a second
        ''' dimension. Otherwise it returns a header line followed by one NAME = value line for
        ''' every column, with names trimmed and upper-cased.
        ''' </summary>
        Friend Function GetTraceInfo(ByRef InParms As String(,), ByVal LogType As String) As String
            Dim LoopVal As Integer
            On Error GoTo Err_Catch

            GetTraceInfo = ""
            If UCase(LogType) <> "INPUT" Then Exit Function

            ' A Nothing array makes LBound raise an error; with Resume Next in force, that is
            ' detected on the next check and the function returns the empty string.
            On Error Resume Next
            LoopVal = LBound(InParms, 2)
            If Err.Number <> 0 Then Exit Function

            On Error GoTo Err_Catch
            GetTraceInfo = MODULE_NAME & ".Request :  - " & LogType & vbNewLine
            For LoopVal = LBound(InParms, 2) To UBound(InParms, 2)
                Select Case UCase(Trim(InParms(0, LoopVal)))
                    ' Card number, CVC and track 2 values are written as **** so they never reach
                    ' the trace text. Each name is trimmed and upper-cased before it is compared
                    ' with these constants.
                    Case INPARM_CARD_NO, INPARM_CARD_CVC, INPARM_CARD_TRACK2
                        GetTraceInfo = GetTraceInfo & UCase(Trim(InParms(0, LoopVal))) & " = " & "****" & vbNewLine
                    Case Else
                        GetTraceInfo = GetTraceInfo & UCase(Trim(InParms(0, LoopVal))) & " = " & InParms(1, LoopVal) & vbNewLine
                End Select
            Next LoopVal

            Exit Function

Err_Catch:
            ' Any other error is raised again with this function's name prefixed to its source, so
            ' the caller still sees it.
            Err.Raise(Err.Number, MODULE_NAME & ".GetTraceInfo/" & Err.Source, Err.Description)
        End Function

        ''' <summary>
        ''' Returns the value from the first column whose name matches without regard to case.
        ''' Returns PA_NO_VALUE when the array is Nothing, the name is absent or the scan fails. For
        ''' example, names A and B with values 1 and 2 give "2" for "b". Names are not trimmed here,
        ''' unlike in GetTraceInfo.
        ''' </summary>
        Friend Function ParamArrayGetValue(ByRef vaParamArray As String(,), ByRef sParamName As String) As String

            Dim iLoopVal As Integer
            Dim sReturnValue As String
            sReturnValue = PA_NO_VALUE

            Try
                If Not IsNothing(vaParamArray) Then
                    For iLoopVal = 0 To UBound(vaParamArray, 2)
                        If UCase(vaParamArray(0, iLoopVal)) = UCase(sParamName) Then
                            sReturnValue = vaParamArray(1, iLoopVal)
                            Exit For
                        End If
                    Next iLoopVal
                End If

            Catch
            Finally
                ParamArrayGetValue = sReturnValue
            End Try

        End Function

        ''' <summary>
        ''' True only when the first matching column holds a value that is not blank after trimming.
        ''' A name that is present with "" or only spaces gives False, and later columns with the
        ''' same name are not checked.
        ''' </summary>
        Friend Function ParamArrayValueExists(ByRef vaParamArray As String(,), ByRef sParamName As String) As Boolean

            Dim iLoopVal As Integer
            Dim sReturnValue As Boolean
            sReturnValue = False

            Try
                If Not IsNothing(vaParamArray) Then
                    For iLoopVal = 0 To UBound(vaParamArray, 2)
                        If UCase(vaParamArray(0, iLoopVal)) = UCase(sParamName) Then
                            If Trim(vaParamArray(1, iLoopVal)) <> "" Then
                                sReturnValue = True
                            End If
                            Exit For
                        End If
                    Next iLoopVal
                End If

            Catch
            Finally
                ParamArrayValueExists = sReturnValue
            End Try
        End Function

        ''' <summary>
        ''' A Nothing array becomes a one-column array. Otherwise one column is added; for example,
        ''' UBound 2 grows to 3 and the new pair lands at index 3. ReDim Preserve can resize only
        ''' the last dimension, which is why entries are stored as columns.
        ''' </summary>
        Friend Sub AddToOutputArray(ByRef OutputParameters As String(,), ByVal sName As String, ByVal sValue As String)
            Dim iIndex As Integer
            Try
                If IsNothing(OutputParameters) Then
                    ReDim OutputParameters(1, 0)
                    iIndex = 0
                Else
                    iIndex = UBound(OutputParameters, 2) + 1
                    ReDim Preserve OutputParameters(1, iIndex)
                End If

                OutputParameters(0, iIndex) = sName
                OutputParameters(1, iIndex) = sValue
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Appends entries for the error code, description and source, plus a base description only
        ''' when one is given. expectedCount is the number of columns beyond the first new one, so 2
        ''' adds three columns and 3 adds four.
        ''' </summary>
        Friend Sub AddErrorToArray(ByRef OutputParameters As String(,),
                                   ByRef ErrorCode As String,
                                   ByRef ErrorSource As String,
                                   ByRef ErrorDescription As String,
                                   Optional errorDescription_Base As String = Nothing)
            Dim iIndex As Integer
            Dim expectedCount As Integer
            If String.IsNullOrEmpty(errorDescription_Base) Then
                expectedCount = 2
            Else
                expectedCount = 3
            End If
            Try
                If IsNothing(OutputParameters) Then
                    ReDim OutputParameters(1, expectedCount)
                    iIndex = 0
                Else
                    iIndex = UBound(OutputParameters, 2) + 1
                    ReDim Preserve OutputParameters(1, iIndex + expectedCount)
                End If

                ' The positions are fixed even though they are written out of order. With two
                ' existing entries, the code lands at index 2, the description at 3 and the source
                ' at 4.
                OutputParameters(0, iIndex) = OUTPARM_ERROR_CODE
                OutputParameters(1, iIndex) = ErrorCode
                OutputParameters(0, iIndex + 2) = OUTPARM_ERROR_SOURCE
                OutputParameters(1, iIndex + 2) = ErrorSource
                OutputParameters(0, iIndex + 1) = OUTPARM_ERROR_DESCRIPTION
                OutputParameters(1, iIndex + 1) = ErrorDescription
                If Not String.IsNullOrEmpty(errorDescription_Base) Then
                    OutputParameters(0, iIndex + 3) = OUTPARM_ERROR_DESCRIPTION_BASE
                    OutputParameters(1, iIndex + 3) = errorDescription_Base
                End If
            Catch
            End Try
        End Sub
    End Module
End Namespace
