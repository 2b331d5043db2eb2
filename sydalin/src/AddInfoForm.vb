' Builds and runs a small floating input dialog that asks for a description or a document number
' and returns the entry through a callback. The constructor builds the form at once; DoModal then
' stores the caller's context and shows it. While the dialog is open, the item and menu handlers
' block the rest of the client. Clicking OK closes the form, and the close event reads the text
' box and calls the stored delegate with that context.
Option Explicit On
Namespace sydalin
Public Class AddInfoForm

    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private oInputForm As SAPbouiCOM.Form = Nothing
    ''' <summary>
    ''' Set only when the form is newly built; while True, other forms and all menus are blocked.
    ''' </summary>
    Private bModalInputBox As Boolean
    Private fnCompleteAddInfoDelegate As CompleteAddInfoDelegate
    ''' <summary>
    ''' These four values are stored by DoModal and handed back unchanged to the callback, except
    ''' that in number mode the prefix is joined with the entered number.
    ''' </summary>
    Private szXMLPath As String
    Private szXMLPathLoc As String
    Private szXMLText As String
    Private szPrefix As String
    Private szTitle As String
    Private bNum As Boolean
    Private oLng As TransTable = Nothing

    ''' <summary>
    ''' Starts True so that closing the dialog any way other than the OK button skips the callback.
    ''' </summary>
    Private bCancel As Boolean = True

    ''' <summary>
    ''' In number mode szDesc is empty and szPrefix carries the prefix followed by the typed number.
    ''' </summary>
    Public Delegate Sub CompleteAddInfoDelegate(ByVal szDesc As String, ByVal szXMLPath As String, ByVal szXMLPathLoc As String, ByVal szXMLText As String, ByVal szPrefix As String)
    ''' <summary>
    ''' The form is built during construction, so DoModal can show it straight away; bDocNum chooses
    ''' number mode over description mode.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable, ByVal sTitle As String, ByVal bDocNum As Boolean)
        Me.oAppSBO = app
        oLng = oLng_
        szTitle = sTitle
        bNum = bDocNum
        CreateInputBox()
    End Sub

    Public Sub CreateInputBox()
        Dim oCreationPackage As SAPbouiCOM.FormCreationParams
        Dim oBtn As SAPbouiCOM.Button
        Dim oItem As SAPbouiCOM.Item
        Dim oTxt As SAPbouiCOM.StaticText
        oCreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        oCreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Floating
        oCreationPackage.UniqueID = "addinfo"
        oCreationPackage.FormType = "addinfo"

        ' If a form with this unique ID already exists it is reused and the layout below is
        ' skipped; otherwise the failed lookup drops into the Catch, which creates it.
        Try
            oInputForm = oAppSBO.Forms.Item("addinfo")
            GoTo ext
        Catch
            oInputForm = oAppSBO.Forms.AddEx(oCreationPackage)
        End Try

        ' The creation parameters are no longer needed once the form exists.
        KillObject(oCreationPackage)
        If bNum Then
            ' oLng is given a key and the English text as its second argument.
            oInputForm.Title = oLng("num_ttl", "Enter Document Number")
        Else
            oInputForm.Title = oLng("desc_ttl", "Enter Description")
        End If
        oInputForm.Height = 160
        oInputForm.Width = 500

        oItem = oInputForm.Items.Add("desc_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
        oItem.Left = 20
        oItem.Width = oInputForm.Width - 50
        oItem.Top = 15
        oItem.Height = 10

        oTxt = oItem.Specific
        If bNum Then
            oTxt.Caption = oLng("num_lbl", "Document Number:")
        Else
            oTxt.Caption = oLng("desc_lbl", "Description:")
        End If


        oItem = oInputForm.Items.Add("desc", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
        oItem.Left = 20
        oItem.Width = oInputForm.Width - 50
        oItem.Top = 35
        oItem.Height = 50


        oItem = oInputForm.Items.Add("adddesc", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Width = 65
        ' With a form width of 500, OK sits at 500-30-65 = 405, and Cancel below at 405-10-65 =
        ' 330, leaving a 10-pixel gap between the two buttons.
        oItem.Left = oInputForm.Width - 30 - oItem.Width
        oItem.Top = 95
        oItem.Height = 19
        oBtn = oItem.Specific
        oBtn.Caption = oLng(oItem.UniqueID, "OK")

        oItem = oInputForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Width = 65
        oItem.Left = oInputForm.Width - 30 - oItem.Width - 10 - oItem.Width
        oItem.Top = 95
        oItem.Height = 19
        oItem.LinkTo = "1"
        oBtn = oItem.Specific
        oBtn.Caption = oLng(oItem.UniqueID, "Cancel")

        bModalInputBox = True

ext:
    End Sub

    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        ' Once the form has closed it is set to Nothing, so every later event is ignored.
        If oInputForm Is Nothing Then Exit Sub
        ' While the dialog is modal, any event on another form brings the dialog back to the front
        ' and is cancelled, before the Before_Action check below.
        If bModalInputBox And FormUID <> oInputForm.UniqueID Then
            If Not oInputForm Is Nothing Then
                oInputForm.Select()
            End If
            BubbleEvent = False
        End If

        If pVal.Before_Action Then Exit Sub

        If Not FormUID = oInputForm.UniqueID Then
            Exit Sub
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pVal.ItemUID
                    ' Clearing bCancel before Close lets the close event below run the callback.
                    Case "adddesc"
                        bCancel = False
                        oInputForm.Visible = False
                        oInputForm.Close()
                    ' Cancel leaves bCancel True, so the close event skips the callback.
                    Case "2"
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If bModalInputBox Then bModalInputBox = False
                If Not bCancel And Not fnCompleteAddInfoDelegate Is Nothing Then
                    Dim oEdit As SAPbouiCOM.EditText
                    oEdit = oInputForm.Items.Item("desc").Specific
                    If Not bNum Then
                        fnCompleteAddInfoDelegate(oEdit.Value, szXMLPath, szXMLPathLoc, szXMLText, szPrefix)
                    Else
                        ' For example, a prefix of "INV" and an entry of "123" give "INV123".
                        Dim sDoc As String = szPrefix & oEdit.Value
                        fnCompleteAddInfoDelegate("", szXMLPath, szXMLPathLoc, szXMLText, sDoc)
                    End If
                End If
                oInputForm = Nothing


        End Select

    End Sub
    ''' <summary>
    ''' Cancels every menu action while the dialog is modal.
    ''' </summary>
    Private Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.MenuEvent
        If bModalInputBox Then
            BubbleEvent = False
        End If
    End Sub
    ''' <summary>
    ''' Stores the context that will be passed back and shows the dialog; the constructor must
    ''' already have built the form.
    ''' </summary>
    Public Sub DoModal(ByVal AddNewFunc As CompleteAddInfoDelegate, ByVal sXMLPath As String, ByVal sXMLPathLoc As String, ByVal sXMLText As String, ByVal sPrefix As String)
        szXMLPath = sXMLPath
        szXMLPathLoc = sXMLPathLoc
        szXMLText = sXMLText
        szPrefix = sPrefix
        fnCompleteAddInfoDelegate = AddNewFunc
        oInputForm.Visible = True
        oInputForm.Select()
    End Sub
End Class
End Namespace
