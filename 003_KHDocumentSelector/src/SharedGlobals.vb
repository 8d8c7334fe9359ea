''' <summary>
''' Runs a stored procedure or a SQL statement through a GalvoNix.KHData object tagged with this
''' add-in's application name and the logged-on handler. It returns a DataSet, or Nothing when the
''' connection is unusable or the call fails, and closes the connection on every path. If the
''' connection checks throw, the statement overload retries once on a fresh data object. The file
''' also holds a WPF Application subclass exposing assembly information, and the settings class with
''' its shared synchronized instance.
''' </summary>
Friend Class SharedGlobals
    Public Shared Function GetDataSet(ByVal sProcedure As String, ByVal oParms() As System.Data.OleDb.OleDbParameter) As DataSet
        Dim objKHData As New GalvoNix.KHData

        ' Each setup step has its own Try, so a failure in one still lets the others and the query
        ' run.
        Try
            objKHData.ApplicationName("KHDesktop_OfficeAddin")
        Catch
        End Try
        Try
            objKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try
        Try
            ' An unusable connection returns Nothing before any query is attempted.
            If objKHData.UsableConnection = False Then
                Return Nothing
            End If

            If objKHData.ConnectionIsOpen = True Then
                ' The handler code is applied again once the connection is known to be open.
                Try
                    objKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                Catch

                End Try
                Return objKHData.FillDataSetWithoutTransaction(sProcedure, oParms)
            Else
                Return Nothing
            End If
        Catch
            ' Any exception becomes Nothing, so callers see failure the same way as an unusable or
            ' closed connection.
            Return Nothing
        Finally
            ' Finally runs even after the Returns above, so the connection is closed and the
            ' object disposed on every path.
            If objKHData IsNot Nothing Then
                Try
                    objKHData.CloseConnection()
                Catch
                End Try
                Try
                    objKHData.Dispose()
                Catch
                End Try
            End If
            objKHData.CloseConnection()
        End Try
        Return Nothing
    End Function
    Public Shared Function GetDataSet(ByVal sql As String) As DataSet
        Dim objKHData As New GalvoNix.KHData

        Try
            objKHData.ApplicationName("KHDesktop_OfficeAddin")
        Catch
        End Try
        Try
            objKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try
        Try
            If objKHData.UsableConnection = False Then
                Return Nothing
            End If
            If objKHData.ConnectionIsOpen = True Then
                Try
                    objKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                Catch

                End Try
                ' A failing query is swallowed here, so the retry below is skipped and control
                ' falls through to the final Return Nothing.
                Try
                    Return objKHData.FillDataSetFromStatementWithTransaction(sql)
                Catch

                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' This is reached only when the connection checks throw: the old connection is closed
            ' and the setup is repeated once on a new data object.
            Try
                objKHData.CloseConnection()
            Catch
            End Try
            Try
                objKHData = New GalvoNix.KHData

                Try
                    objKHData.ApplicationName("KHDesktop_OfficeAddin")
                Catch
                End Try
                Try
                    objKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                Catch
                End Try
                If objKHData.UsableConnection = False Then
                    Return Nothing
                End If
                Return objKHData.FillDataSetFromStatementWithTransaction(sql)

            Catch ex2 As Exception
                Return Nothing
            End Try
        Finally
            objKHData.CloseConnection()
        End Try
        Return Nothing
    End Function
    Public Shared Sub DummySub()

    End Sub
End Class
Friend Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> _
        Get
            ' A new AssemblyInfo is built for the executing assembly on each read.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

End Class

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.8.1.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single settings instance so that access from several threads is
    ''' serialized.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class
