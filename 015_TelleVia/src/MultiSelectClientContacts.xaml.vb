Imports EvlavelCOM
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for MultiSelectClientContacts.xaml
''' </summary>
Partial Class MultiSelectClientContacts
    Implements IDialog

#Region "IDialog Implementation"
    ''' <summary>Implement AfterLoad but don't do anything to stop hidden IDialog features</summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        'Do nothing
    End Sub

    ''' <summary>Cancel flag is used to see if the user cancelled the dialog</summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>Set the Cancelled flag to false and close the dialog</summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ''We are done, close the dialog
        Me.Cancelled = False
        ' Cancelled is set before Close so that it is already valid when the caller regains
        ' control.
        System.Windows.Window.GetWindow(Me).Close()
    End Sub

    ''' <summary>Set the Cancelled flag to true</summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' This only sets the flag; the IsCancel button closes the window.
        Me.Cancelled = True
    End Sub

    ''' <summary>Kill any timers on the dialog for background operations</summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'Do nothing
    End Sub

    ''' <summary>Save the state of the window in order that it can be correctly reloaded next time
    ''' without any narrowing of the preview pane</summary>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'Do nothing
    End Sub
#End Region

#Region "Constructor"
    Private msAction As String = "&"
    Private msField As String = String.Empty
    Private msFieldPrefix As String = String.Empty
    Private moCAList As List(Of ClientContact)

    ''' <summary>Store the list of Client Contacts and set them up</summary>
    Public Sub New(oCAList As List(Of ClientContact), sAction As String, sField As String, sFieldPrefix As String)
        'Set global values
        'This dialog is started with values that separate out multiple client contacts list
        'values from ForEach loops in the document.
        Me.msAction = sAction
        Me.msField = sField
        Me.msFieldPrefix = sFieldPrefix

        ' This call is required by the designer.
        InitializeComponent()

        Me.Title = "Select " & TellaNo.ClientLabel & " Contact(s)"

        'Set the field name on the screen
        Me.tbFieldName.Text = Me.msField


        'Display a description of separator
        If Me.msAction = "&" Then
            Me.tbSeparator.Text = "Values separated by " & Chr(34) & " and " & Chr(34)
        ElseIf Me.msAction = "," Then
            Me.tbSeparator.Text = "Comma separated values"
        ElseIf Me.msAction.ToLower() = "r" Then
            ' Only "r" is compared case-insensitively. An action other than "&", "," or "r" leaves
            ' the separator description blank.
            Me.tbSeparator.Text = "Each value on a separate line"
        End If

        Me.moCAList = oCAList
        ' The ListView shares the same list object as moCAList. Skip, Select all and Unselect all
        ' therefore change the items shown, and SelectionChanged reads those same items.
        Me.lvClientContacts.ItemsSource = moCAList
    End Sub
#End Region

#Region "Button Handlers"
    ''' <summary>Button to say we are all done editing here</summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    ''' <summary>Button to say we don't want to do any more editing here</summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>Button to de-select all the contacts in the list to skip this field</summary>
    Private Sub btnSkip_Click(sender As Object, e As RoutedEventArgs) Handles btnSkip.Click
        'Unselect all the contacts to skip the field
        For Each oCA As ClientContact In moCAList
            oCA.Selected = False
        Next
        ' A skip leaves every contact unselected and Cancelled False. The caller can only tell a
        ' skip from OK by the empty selection.
        HandleAccepted()
    End Sub
#End Region

#Region "Second Preview Control"
    ''' <summary>Display the second preview in the bottom region for the contacts selected</summary>
    ''' <remarks>We have a check box bound to the Selected property of the ClientContact and it fires
    ''' this event according to a style set in the ListView control. This event updates the Separator
    ''' method view to show to the user what the SeparateListValues() method used in the template
    ''' will return as the value of the multi-select dialogs result.</remarks>
    Private Sub SelectionChanged(sender As Object, e As RoutedEventArgs)
        'Remove any children of the results textblock.  We write xml into the tb then build
        'the interior contents to show the user.
        Do While Me.tbResult.Inlines.Count > 0
            ' Clears the preview so that each checkbox change rebuilds it from scratch instead of
            ' appending to the previous result.
            Me.tbResult.Inlines.Remove(Me.tbResult.Inlines.ElementAtOrDefault(0))
        Loop

        'Identify the ListView control and its children that contain the checkboxes - these
        'are the contact rows bound to the ClientContact object.
        Dim lSCCList As List(Of ClientContact)
        lSCCList = TryCast(Me.lvClientContacts.ItemsSource, List(Of ClientContact))

        'Now loop through those that are selected and add their prefix value to our result list
        'dependent on the value of mAction i.e., & or , or comma etc.
        Dim oXD As New Xml.XmlDocument
        Dim xNode As Xml.XmlElement = oXD.CreateElement("search")
        oXD.AppendChild(xNode)
        Dim xAttr As Xml.XmlAttribute
        'Use this case on all values because all the values will show the selected contacts in the case
        'Check the length of the list to make sure there is a case
        If lSCCList.Count > 0 Then
            xAttr = oXD.CreateAttribute("case")
            xAttr.Value = lSCCList(0).CaseCode
            xNode.Attributes.SetNamedItem(xAttr)

            'Add the xattr for handler=ADM because all handler values will evaluate to correct value dependent
            'on the selected value of the Selected contact.
            xAttr = oXD.CreateAttribute("handler")
            xAttr.Value = "ADM"
            xNode.Attributes.SetNamedItem(xAttr)
        End If

        For Each oCC As ClientContact In lSCCList
            If oCC.Selected Then
                'We need to look up the value from the Contacts table by the Seq id added to
                'the field value
                Dim xField As Xml.XmlElement = oXD.CreateElement("Field")
                xNode.AppendChild(xField)
                'Set the xfield values
                xAttr = oXD.CreateAttribute("ID")
                ' Zero-pads Seq to two digits by adding 100 and dropping the first digit: Seq 7
                ' gives "107" and then "#07", Seq 12 gives "#12". This only holds for Seq 0 to 99;
                ' Seq 100 gives "#00" and Seq -5 gives "#5".
                xAttr.Value = Me.msFieldPrefix & Me.msField & "#" & (100 + oCC.Seq).ToString.Substring(1)
                xField.Attributes.SetNamedItem(xAttr)
            End If
        Next

        Dim oDS As DataSet
        oDS = Nothing
        'Load up the dataset with client role values
        Try
            ' Any exception from the query leaves oDS as Nothing, and the preview then stays
            ' empty.
            oDS = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", oXD.OuterXml)
        Catch
        End Try

        'Now walk the dataset and return the xlst returned from the query for each record
        'Either a partial address, full name or if assoc. fieldname, the rolename.
        If Not oDS Is Nothing Then
            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 _
            AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                Dim iRow As Integer = 0
                Dim iRowCount As Integer = oDS.Tables(0).Rows.Count
                For Each oSCRow As DataRow In oDS.Tables(0).Rows
                    iRow += 1
                    ' No separator goes before the first row. Every gap except the last gets ", "
                    ' (or a line break), and the last gap gets " and ", ", " or a line break. With
                    ' "&" and three rows the preview reads "A, B and C".
                    If iRow > 1 Then
                        'Add the separator text
                        If iRow < iRowCount Then
                            If Me.msAction = "&" Or Me.msAction = "," Then
                                Dim oTempRun As New Documents.Run(", ")
                                Me.tbResult.Inlines.Add(oTempRun)
                            Else
                                ' Any action other than "&" or "," is shown as line breaks, not
                                ' only "r".
                                Me.tbResult.Inlines.Add(New Documents.LineBreak)
                            End If
                        Else
                            If Me.msAction = "&" Then
                                Dim oTempRun As New Documents.Run(" and ")
                                Me.tbResult.Inlines.Add(oTempRun)
                            ElseIf Me.msAction = "," Then
                                Dim oTempRun As New Documents.Run(", ")
                                Me.tbResult.Inlines.Add(oTempRun)
                            Else
                                Me.tbResult.Inlines.Add(New Documents.LineBreak)
                            End If
                        End If
                    End If
                    'Add the value text as a Run inline
                    Dim oTempR As New Documents.Run(oSCRow("Value"))
                    Me.tbResult.Inlines.Add(oTempR)
                Next
            End If
            ' The dataset is only used to build the preview, so it is released once the text has
            ' been built.
            oDS.Dispose()
        End If
    End Sub
#End Region

#Region "UI Helpers"
    ''' <summary>Select all the list items</summary>
    Private Sub DoSelectAll()
        'Build a list and set them all to true
        For Each oCC As ClientContact In moCAList
            oCC.Selected = True
        Next
    End Sub

    ''' <summary>Unselect all the list members</summary>
    Private Sub DoUnselectAll()
        'Build list and set them all to false
        For Each oCC As ClientContact In moCAList
            oCC.Selected = False
        Next
    End Sub

    ''' <summary>Select all or unselect all logic from screen</summary>
    Private Sub lvClientContacts_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lvClientContacts.PreviewMouseDown
        If Not e Is Nothing AndAlso Not e.OriginalSource Is Nothing Then
            Dim sbt As Controls.Image = TryCast(e.OriginalSource, Controls.Image)
            If Not sbt Is Nothing AndAlso Not sbt.Parent Is Nothing Then
                Dim sbc As Controls.Grid = Nothing
                sbc = TryCast(sbt.Parent, Controls.Grid)
                If Not sbc Is Nothing Then
                    ' The header images are matched by their parent Grid's reference, not by name.
                    ' Marking the event handled stops the ListView from also treating the click as
                    ' a normal mouse press.
                    If sbc Is Me.gSelectAll Then
                        'Select all
                        Me.DoSelectAll()
                        e.Handled = True
                        Return
                    ElseIf sbc Is Me.gUnselectAll Then
                        'Unselect all
                        Me.DoUnselectAll()
                        e.Handled = True
                        Return
                    End If
                End If
            End If
        End If
    End Sub
#End Region

End Class
