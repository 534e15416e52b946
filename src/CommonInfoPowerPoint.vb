' Looks up translated UI text through a stored procedure and writes it into Windows Forms
' controls. TranslateForm or TranslateFormV2 stores the form name, database and language in public
' module fields, then walks the top-level controls. TranslateControls does that walk, and
' TranslateSubControlPanel recurses into TableLayoutPanels; both read those fields. Each leaf
' control's Text becomes the result of TopMessageV2, which also overwrites the shared database and
' language fields on every call.
Imports System.Data.SqlClient

Public Module CommonInfoPowerPoint


#Region "Message of miridor"
    Public _Db As Microsoft.Practices.EnterpriseLibrary.Data.Database
    Public _Lg As String
    Public _FormName As String

    ''' <summary>
    ''' Any exception returns the default value, which then ends up as the control's text. A
    ''' DBNull scalar also fails on conversion and lands there.
    ''' </summary>
    Public Function TopMessageV2(ByVal db As Microsoft.Practices.EnterpriseLibrary.Data.Database, ByVal appModule As String, ByVal type As String, ByVal code As String, ByVal lg As String, ByVal value As String, Optional ByVal SqlConnection As String = "TopPortal") As String

        Try

            _Db = db
            _Lg = lg
            Dim result As String = String.Empty
            Try

            Catch ex As Exception
            End Try

            If result Is String.Empty Then
                Dim cmd As SqlCommand
                Dim sStoredProcName As String = "[dbo].[sp_PortalTopMessage]"

                ' A Nothing db fails here, and the outer Catch turns that into the caller's
                ' default rather than an error, as happens for the ribbon labels when Common.Db is
                ' Nothing.
                cmd = _Db.GetStoredProcCommand(sStoredProcName)
                ' @AppCode is always "000"; the message is selected by module, type, code and
                ' language, and value is sent as @default.
                _Db.AddInParameter(cmd, "@AppCode", DbType.String, "000")
                _Db.AddInParameter(cmd, "@cModule", DbType.String, appModule)
                _Db.AddInParameter(cmd, "@cType", DbType.String, type)
                _Db.AddInParameter(cmd, "@cCode", DbType.String, code)
                _Db.AddInParameter(cmd, "@cLg", DbType.String, lg)
                _Db.AddInParameter(cmd, "@default", DbType.String, value)
                result = _Db.ExecuteScalar(cmd)
                Return result
            Else
                Return result
            End If
        Catch ex As Exception
            Return value
        End Try

    End Function

    ''' <summary>
    ''' Must run before the control walkers, because they take the form name, database and language
    ''' from the fields set here. Only the form's direct controls are passed on.
    ''' </summary>
    Public Sub TranslateForm(ByVal form As Control, ByVal db As Microsoft.Practices.EnterpriseLibrary.Data.Database, ByVal lg As String)
        _FormName = form.Name
        _Db = db
        _Lg = lg

        Dim controls = form.Controls.Cast(Of Control)

        TranslateControls(controls, GetType(Label))
        TranslateControls(controls, GetType(Button))
        TranslateControls(controls, GetType(CheckBox))

    End Sub
    ''' <summary>
    ''' Runs exactly the same steps as TranslateForm.
    ''' </summary>
    Public Sub TranslateFormV2(ByVal form As Control, ByVal db As Microsoft.Practices.EnterpriseLibrary.Data.Database, ByVal lg As String)
        _FormName = form.Name
        _Db = db
        _Lg = lg

        Dim controls = form.Controls.Cast(Of Control)

        TranslateControls(controls, GetType(Label))
        TranslateControls(controls, GetType(Button))
        TranslateControls(controls, GetType(CheckBox))

    End Sub

    Public Sub TranslateSubControlPanel(ByVal c As TableLayoutPanel)

        Dim arr As String() = {"Button", "Label", "CheckBox", "TableLayoutPanel"}

        ' Only controls whose exact runtime type name is listed are kept, so a subclass such as
        ' LinkLabel, whose type name differs, is left untranslated.
        Dim ctls = From ctl As Control In (c.Controls).Cast(Of Object)
                             Where arr.Contains(ctl.GetType().Name)
                             Select ctl


        For Each ctl As Control In ctls
            If arr.Contains(ctl.GetType().Name) Then
                ' Nested TableLayoutPanels with children are recursed into; one without children
                ' falls through and has its own Text translated.
                If ctl.HasChildren And ctl.GetType().Name = "TableLayoutPanel" Then
                    TranslateSubControlPanel(ctl)
                Else
                    ' Keys here differ from TranslateControls. For form "FrmSave" and label
                    ' "lblTitle" this looks up module "FrmSave_Control" and type "Label", with the
                    ' current text as the default.
                    ctl.Text = TopMessageV2(_Db, _FormName & "_Control", ctl.GetType().Name, ctl.Name, _Lg, ctl.Text, "TopPortal")
                End If
            End If

        Next
    End Sub

    Public Sub TranslateControls(ByVal controls As IEnumerable(Of Object),
                                 ByVal type As Type)
        For Each c In controls.ToList()
            ' A container that is not a TableLayoutPanel is skipped, along with its own text and
            ' all its children.
            If c.HasChildren Then
                If c.GetType().Name = "TableLayoutPanel" Then
                    TranslateSubControlPanel(c)
                End If
            Else
                ' At top level the same label looks up module "FrmSaveControl", type
                ' "System.Windows.Forms.Label" and an empty default.
                c.Text = TopMessageV2(_Db, _FormName & "Control", c.GetType.ToString(), c.Name, _Lg, "", "TopPortal")
            End If
        Next
    End Sub
#End Region

End Module
