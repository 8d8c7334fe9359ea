' Implements a dialog where the user ticks case associates for one field and sees a preview of the
' text they produce. The constructor stores the separator mode, associate type, field name and
' prefix, and binds the caller's list to lvCaseAssociates. SelectionChanged builds an XML search
' request with one Field element per selected associate, sends it through DBCode, and writes the
' returned values into tbResult, joined according to the mode. OK and Skip close the window with
' Cancelled set to False, and Skip first clears every selection. Cancel only sets the flag.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml
Imports GalvoNix
Partial Class MultiSelectCaseAssociates
    Implements IDialog
    ''' <summary>
    ''' Separator mode: "&amp;" joins values as "A, B and C", "," joins them with commas, and "r" or
    ''' "R" puts each value on its own line.
    ''' </summary>
    Private msAction As String = "&"
    Private msType As String = String.Empty
    Private msField As String = String.Empty
    Private msFieldPrefix As String = String.Empty
    ''' <summary>
    ''' This is the same list instance the caller passes in and the one bound as ItemsSource, so
    ''' changes to Selected made here reach the caller's objects.
    ''' </summary>
    Private moCAList As List(Of CaseAssociate)
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Only the accept path closes the host window. HandleCancel just sets the flag.
        Me.Cancelled = False
        Dim oWindow As Window = Window.GetWindow(Me)
        oWindow.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub New(oCAList As List(Of CaseAssociate), sAction As String, sType As String, sField As String, sFieldPrefix As String)

        msAction = sAction
        msType = sType
        msField = sField
        msFieldPrefix = sFieldPrefix

        ' This call is required by the designer.
        InitializeComponent()

        Me.Title = "Select " & TellaNo.CaseLabel & " " & TellaNo.AssociateLabel & "(s)"
        tbAssociateType.Text = msType
        tbFieldName.Text = msField
        ' Any other action value leaves tbSeparator's text as it is.
        If msAction = "&" Then
            tbSeparator.Text = "Values separated by "" and """
        ElseIf msAction = "," Then
            tbSeparator.Text = "Comma separated values"
        ElseIf msAction.ToLower = "r" Then
            tbSeparator.Text = "Each value on a separate line"
        End If

        moCAList = oCAList
        lvCaseAssociates.ItemsSource = moCAList

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As RoutedEventArgs) Handles btnSkip.Click
        ' Skip returns as accepted but with no associate selected.
        For Each oCa As CaseAssociate In moCAList
            oCa.Selected = False
        Next
        Me.HandleAccepted()
    End Sub
    Private Sub SelectionChanged(sender As Object, e As RoutedEventArgs)
        ' Clears the previous preview so each rebuild starts from empty.
        Do While tbResult.Inlines.Count > 0
            tbResult.Inlines.Remove(tbResult.Inlines(0))
        Loop

        Dim oCAList = TryCast(lvCaseAssociates.ItemsSource, List(Of CaseAssociate))
        Dim oXML As New XmlDocument
        Dim oSrch As XmlElement = oXML.CreateElement("search")
        oXML.AppendChild(oSrch)
        Dim oAtt As XmlAttribute
        ' The case and handler attributes are added only when the list has at least one entry. For
        ' an empty list, the request is a bare search element.
        If oCAList.Count > 0 Then
            'case code is irreleveant, should not be used
            oAtt = oXML.CreateAttribute("case")
            oAtt.Value = oCAList(0).CaseCode
            oSrch.Attributes.SetNamedItem(oAtt)

            oAtt = oXML.CreateAttribute("handler")
            oAtt.Value = "ADM"
            oSrch.Attributes.SetNamedItem(oAtt)
        End If

        For Each c As CaseAssociate In oCAList
            If c.Selected = True Then
                Dim oField As XmlElement = oXML.CreateElement("Field")
                oSrch.AppendChild(oField)
                oAtt = oXML.CreateAttribute("ID")
                ' Zero-pads Seq to two digits by adding 100 and dropping the first character. Seq
                ' 5 gives "105", then "#05", and Seq 12 gives "#12". A Seq of 100 or more keeps
                ' three digits.
                oAtt.Value = msFieldPrefix & msField & "." & msType & "#" & CStr(100 + c.Seq).Substring(1)
                oField.Attributes.SetNamedItem(oAtt)
            End If
        Next
        Dim oDS As DataSet = Nothing
        Try
            ' If the call throws, oDS stays Nothing and the preview is left empty.
            oDS = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", {oXML.OuterXml})
        Catch
        End Try
        If oDS IsNot Nothing Then


            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 Then
                If oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    Dim nRowNumber As Integer = 0
                    Dim nRowCount As Integer = oDS.Tables(0).Rows.Count
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        nRowNumber += 1
                        Dim oRun As Documents.Run
                        ' Every value after the first is preceded by a separator. Middle values
                        ' get ", " in "&" and "," modes, and the last value gets the mode's final
                        ' joiner. For example, three rows A, B and C in "&" mode give "A, B and
                        ' C". In "r" mode, every separator is a line break.
                        If nRowNumber > 1 Then
                            'add the comma
                            If nRowNumber < nRowCount Then
                                If msAction = "&" Or msAction = "," Then
                                    oRun = New Documents.Run(", ")
                                    tbResult.Inlines.Add(oRun)
                                Else
                                    tbResult.Inlines.Add(New Documents.LineBreak)
                                End If
                            ElseIf msAction = "&" Then
                                oRun = New Documents.Run(" and ")
                                tbResult.Inlines.Add(oRun)

                            ElseIf msAction = "," Then
                                oRun = New Documents.Run(", ")
                                tbResult.Inlines.Add(oRun)
                            Else
                                tbResult.Inlines.Add(New Documents.LineBreak)
                            End If
                        End If
                        ' Each row's Value column becomes one text run.
                        oRun = New Documents.Run(CStr(oRow!Value))
                        tbResult.Inlines.Add(oRun)
                    Next
                End If
            End If
            oDS.Dispose()
        End If

    End Sub
    Private Sub DoSelectAll()
        For Each oCa As CaseAssociate In moCAList
            oCa.Selected = True
        Next
    End Sub
    Private Sub DoUnselectAll()
        For Each oCa As CaseAssociate In moCAList
            oCa.Selected = False
        Next

    End Sub

    ''' <summary>
    ''' Intercepts clicks before the list view processes them. Only an image whose direct parent is
    ''' the gSelectAll or gUnselectAll grid triggers select all or unselect all.
    ''' </summary>
    Private Sub lvCaseAssociates_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles lvCaseAssociates.PreviewMouseDown

        Dim oImage As Controls.Image = Nothing
        If e IsNot Nothing Then
            If e.OriginalSource IsNot Nothing Then
                oImage = TryCast(e.OriginalSource, Controls.Image)
                If oImage IsNot Nothing Then
                    If oImage.Parent IsNot Nothing Then
                        Dim oGrid As Grid = Nothing
                        oGrid = TryCast(oImage.Parent, Grid)
                        If oGrid IsNot Nothing Then
                            If oGrid Is gSelectAll Then
                                DoSelectAll()

                            ElseIf oGrid Is gUnselectAll Then
                                DoUnselectAll()
                            Else
                                ' Images inside other grids are left unhandled, so the list view's
                                ' normal click behaviour still applies.
                                Exit Sub
                            End If
                            ' Marking the event handled stops the list view from also acting on
                            ' this click.
                            e.Handled = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
