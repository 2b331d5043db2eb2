Imports System.Text.RegularExpressions

Namespace sydalin
''' <summary>
''' Result window of the "check sequence in description" button of the User Documents Report. The
''' first number in each description is its sequence number; the form "chkseq" shows the range
''' found, the numbers missing in it, the numbers that appear more than once and how many
''' descriptions carry no number.
''' </summary>
Public Class SeqForm
    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private oForm As SAPbouiCOM.Form = Nothing
    Private oLng As TransTable = Nothing

    ''' <summary>
    ''' The latest instance. The caller keeps no reference and the form sends no close event, so a
    ''' new check lets the previous instance go by cutting it off the application's events.
    ''' </summary>
    Private Shared oCurrent As SeqForm = Nothing

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable, ByVal lst As List(Of String))
        If oCurrent IsNot Nothing Then oCurrent.oAppSBO = Nothing
        oCurrent = Me
        oAppSBO = app
        oLng = oLng_
        Try
            CreateForm()
            Dim oEdit As SAPbouiCOM.EditText = oForm.Items.Item("res").Specific
            oEdit.Value = CheckSequence(lst)
            oForm.Visible = True
            oForm.Select()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SeqForm::New: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An open "chkseq" form is reused, and only its text changes.
    ''' </summary>
    Private Sub CreateForm()
        Try
            oForm = oAppSBO.Forms.Item("chkseq")
            Exit Sub
        Catch 'Exception, form does not exist
        End Try

        Dim oCreationParams As SAPbouiCOM.FormCreationParams
        oCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        oCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
        oCreationParams.UniqueID = "chkseq"
        oCreationParams.FormType = "chkseq"
        oForm = oAppSBO.Forms.AddEx(oCreationParams)
        KillObject(oCreationParams)

        oForm.Title = oLng("chkseq", "Check sequence in description")
        oForm.Width = 420
        oForm.Height = 330

        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button

        oItem = oForm.Items.Add("res", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
        oItem.Left = 10
        oItem.Top = 10
        oItem.Width = oForm.ClientWidth - 20
        oItem.Height = oForm.ClientHeight - 50

        ' Item "2" is the client's own Cancel button; the handler closes the form as well.
        oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Width = 65
        oItem.Left = oForm.ClientWidth - 10 - oItem.Width
        oItem.Top = oForm.ClientHeight - 30
        oItem.Height = 19
        oButton = oItem.Specific
        oButton.Caption = oLng("Close", "Close")
    End Sub

    ''' <summary>
    ''' For example "inv 3", "inv 4", "inv 4", "inv 8", "copy" gives from 3 to 8, missing 5-7,
    ''' repeated 4 (x2) and one description without a number. Leading zeros do not count.
    ''' </summary>
    Private Function CheckSequence(ByVal lst As List(Of String)) As String
        Dim oCounts As New SortedDictionary(Of Long, Integer)
        Dim iNoNumber As Integer = 0
        Dim nNumber As Long
        For Each sDesc As String In lst
            Dim oMatch As Match = Regex.Match(If(sDesc, ""), "\d+")
            If oMatch.Success AndAlso Long.TryParse(oMatch.Value, nNumber) Then
                If oCounts.ContainsKey(nNumber) Then
                    oCounts(nNumber) += 1
                Else
                    oCounts.Add(nNumber, 1)
                End If
            Else
                iNoNumber += 1
            End If
        Next

        Dim sb As New System.Text.StringBuilder
        sb.AppendLine(oLng("total", "Total") & ": " & lst.Count)
        If oCounts.Count > 0 Then
            Dim nFirst As Long = oCounts.Keys.First()
            Dim nPrev As Long = nFirst
            Dim lstMissing As New List(Of String)
            Dim lstRepeated As New List(Of String)
            For Each kv As KeyValuePair(Of Long, Integer) In oCounts
                ' A gap of one number is written alone, a longer gap as a range.
                If kv.Key = nPrev + 2 Then
                    lstMissing.Add(CStr(nPrev + 1))
                ElseIf kv.Key > nPrev + 2 Then
                    lstMissing.Add((nPrev + 1) & "-" & (kv.Key - 1))
                End If
                If kv.Value > 1 Then lstRepeated.Add(kv.Key & " (x" & kv.Value & ")")
                nPrev = kv.Key
            Next
            sb.AppendLine(oLng("seqfrom", "From number") & ": " & nFirst & "    " & oLng("seqto", "To number") & ": " & nPrev)
            sb.AppendLine(oLng("seqmiss", "Missing numbers") & ": " & If(lstMissing.Count = 0, "-", String.Join(", ", lstMissing)))
            sb.AppendLine(oLng("seqdupl", "Repeated numbers") & ": " & If(lstRepeated.Count = 0, "-", String.Join(", ", lstRepeated)))
        End If
        If iNoNumber > 0 Then
            sb.AppendLine(oLng("seqnonum", "Descriptions without a number") & ": " & iNoNumber)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Only the click on "2" is handled: it closes the form. Clicks are the only events the
    ''' add-on's filter lets through for "chkseq".
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        If FormUID <> "chkseq" Or pVal.Before_Action Then Exit Sub
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "2" Then
            Try
                ' The client may already have closed it through its own Cancel button.
                oAppSBO.Forms.Item("chkseq").Close()
            Catch
            End Try
            oForm = Nothing
        End If
    End Sub

End Class
End Namespace
