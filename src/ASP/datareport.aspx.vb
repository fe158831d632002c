' Builds the whole control tree of an admin reporting page in code: a head with style sheets and
' client script, then a form holding a filter area, a results grid and export links. Each Build
' function creates one control, stores it in the field of the same name so other page code can
' reach it, sets its properties and returns it to its parent's builder. The parent adds it between
' literal markup chunks, so the order of the AddParsedSubObject calls is the render order.
' FrameworkInitialize starts the chain through BuildControlTree, and a shared string resource read
' in the constructor is written out by RenderStyleCodeBlock at render time. Client script in the
' head ties the run buttons, export links and loading images together by element ID.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Namespace ASP

    Partial Public Class admin_reporting_datareport_aspx
        Inherits Global.admin_reporting_datareport

        ''' <summary>
        ''' Shared across every instance in the application domain, so only the first page
        ''' constructed reads the string resource and later requests reuse it.
        ''' </summary>
        Private Shared initialized As Boolean
        ''' <summary>
        ''' Resource handle passed to SetStringResourcePointer in FrameworkInitialize;
        ''' RenderStyleCodeBlock later writes slices of it to the response.
        ''' </summary>
        Private Shared stringResource As Object

        Public Sub New()
            ' The framework resolves the ~ URLs on the links and images below against this
            ' app-relative path.
            Me.AppRelativeVirtualPath = "~/admin/reporting/datareport.aspx"
            ' This check runs on every construction, but it stays False only until the first read,
            ' so the resource is loaded once and then cached.
            If Not initialized Then
                stringResource = Me.ReadStringResource()
                initialized = True
            End If
            ' ScriptTimeout is in seconds, so 30000000 lets a request run for about 347 days
            ' (30000000 / 86400), which in practice means no time limit for long report queries or
            ' exports.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False turns off the wiring of Page_Load-style handlers by name, so each
        ''' handler has to be attached explicitly, as RadGrid1_ColumnCreated is in BuildRadGrid1.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Builds the head element. Children render in the order they are added: the two style
        ''' sheets, then the script includes, the title, the litHead placeholder, the code block,
        ''' and last the inline style and script.
        ''' </summary>
        Private Function BuildHead1() As HtmlHead
            Dim head As New HtmlHead("head")
            ' The field is assigned before any children are added, so code that holds Head1 sees
            ' the same object the page renders.
            Head1 = head
            head.ID = "Head1"
            Dim parser As IParserAccessor = head

            Dim styleLink As New HtmlLink()
            ' HtmlLink resolves this ~ path when it renders, so the style sheet URL follows the
            ' application's virtual directory.
            styleLink.Href = "~/App_Themes/stylesheet-8000.css"
            CType(styleLink, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(styleLink, IAttributeAccessor).SetAttribute("type", "text/css")
            parser.AddParsedSubObject(styleLink)

            Dim menuLink As New HtmlLink()
            menuLink.Href = "~/App_Themes/Menu.Metro.css"
            CType(menuLink, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(menuLink, IAttributeAccessor).SetAttribute("type", "text/css")
            parser.AddParsedSubObject(menuLink)

            ' A ~ inside a literal would not be resolved, so these script tags use paths rooted at
            ' the site root, not the application root. jQuery is listed first so it loads before
            ' the second library.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "<script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>" & vbCrLf &
                "<script type=""text/javascript"" src=""/App_JScript/cs_library-8000.min.js""></script>" & vbCrLf))

            ' An empty title element that gives Page.Title somewhere to render.
            parser.AddParsedSubObject(New HtmlTitle())

            Dim headLiteral As New Literal()
            ' Stored in litHead so page code can insert extra head markup at run time. It renders
            ' nothing until its Text is set.
            litHead = headLiteral
            headLiteral.ID = "litHead"
            parser.AddParsedSubObject(headLiteral)

            Dim codeBlock As New RadCodeBlock()
            ' The code block has no parsed children. It renders through RenderStyleCodeBlock
            ' instead, so its text and the embedded resource URL are written fresh on each render.
            codeBlock.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderStyleCodeBlock))
            parser.AddParsedSubObject(codeBlock)

            ' The style rule gives html, body and form a height of 100%, so MainPanel and
            ' innerPageContainer, which are also sized at 100%, fill the window and scroll inside
            ' it. The script functions are called by name from server-side settings:
            ' onRequestStart from RadAjaxManager1, onLoad from UsersSecurityGroups, RunReport and
            ' RunReport2 from the two run buttons, and ExportAlert from both export links.
            ' Renaming a function here means renaming its string there as well.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "    <style type=""text/css"">" & vbCrLf &
                "    html, body, form " & vbCrLf &
                "        {" & vbCrLf &
                "        height:100%;" & vbCrLf &
                "        margin:0;" & vbCrLf &
                "        padding:0;" & vbCrLf &
                "        " & vbCrLf &
                "        }" & vbCrLf &
                "     </style>" & vbCrLf &
                "    <script type=""text/javascript"">" & vbCrLf &
                "        function onRequestStart(sender, args) {" & vbCrLf &
                "            if (args.get_eventTarget().indexOf(""ExportButton"") >= 0) {" & vbCrLf &
                "                args.set_enableAjax(false);" & vbCrLf &
                "            }" & vbCrLf &
                vbCrLf &
                "            if (args.get_eventTarget().indexOf(""ExportButton2"") >= 0) {" & vbCrLf &
                "              args.set_enableAjax(false);" & vbCrLf &
                "            }" & vbCrLf &
                "        }" & vbCrLf &
                "                " & vbCrLf &
                "        function onLoad(sender, args) {" & vbCrLf &
                "            HideLoadingImage();" & vbCrLf &
                vbCrLf &
                "            $telerik.$(sender.get_inputElement()).on('keypress', function (e) {" & vbCrLf &
                "                if (sender.get_entries().get_count() > 0) {" & vbCrLf &
                "                    e.preventDefault();" & vbCrLf &
                "                }" & vbCrLf &
                "            });" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        function RunReport() {" & vbCrLf &
                "            document.getElementById('SearchLoadingImage').style.display = 'block';" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        function RunReport2() {" & vbCrLf &
                "            document.getElementById('SearchLoadingImage2').style.display = 'block';" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        function HideLoadingImage() {" & vbCrLf &
                "            document.getElementById('SearchLoadingImage').style.display = 'none';" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        function ExportAlert() {" & vbCrLf &
                "            document.getElementById('SearchLoadingImage').style.display = 'block';" & vbCrLf &
                "            document.getElementById('ExportLabel').style.display = 'block';" & vbCrLf &
                "            " & vbCrLf &
                "            setTimeout(function () {" & vbCrLf &
                "                HideLoadingImage();" & vbCrLf &
                "                document.getElementById('ExportLabel').style.display = 'none';" & vbCrLf &
                "            }, 2500);" & vbCrLf &
                "        }" & vbCrLf &
                "    </script>" & vbCrLf))

            Return head
        End Function

        ''' <summary>
        ''' Render callback for the code block. It writes the resource slice at offset 0 with size
        ''' 349, then the sprite URL, then the slice at offset 349 with size 440. The second slice
        ''' starts where the first ends, so the URL lands between two contiguous pieces of resource
        ''' text.
        ''' </summary>
        Private Sub RenderStyleCodeBlock(writer As HtmlTextWriter, parameterContainer As Control)
            Me.WriteUTF8ResourceString(writer, 0, 349, True)
            ' GetWebResourceUrl builds the handler URL for the image embedded in the Telerik
            ' assembly at run time. That is why the URL is computed here and not stored in the
            ' resource text.
            writer.Write(Telerik.Web.SkinRegistrar.GetWebResourceUrl(Me.Page, GetType(RadGrid), "Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png"))
            Me.WriteUTF8ResourceString(writer, 349, 440, True)
        End Sub

        ''' <summary>
        ''' Creates the script manager that the AJAX manager, AJAX panel and other Telerik controls
        ''' on the page rely on.
        ''' </summary>
        Private Function BuildRadScriptManager1() As RadScriptManager
            Dim manager As New RadScriptManager()
            RadScriptManager1 = manager
            manager.ID = "RadScriptManager1"
            ' AsyncPostBackTimeout is in seconds, so 3600 lets a partial postback, such as a
            ' report run inside MainPanel, wait up to one hour before the client gives up.
            manager.AsyncPostBackTimeout = 3600
            Return manager
        End Function

        ''' <summary>
        ''' Configures the AJAX manager: which client function runs before each request, and which
        ''' control refreshes which during a partial update.
        ''' </summary>
        Private Function BuildRadAjaxManager1() As RadAjaxManager
            Dim manager As New RadAjaxManager()
            RadAjaxManager1 = manager
            ' ApplyStyleSheetSkin applies any theme skin before the explicit property assignments
            ' that follow, so those assignments win over the skin. The same order is used in every
            ' builder that calls it.
            manager.ApplyStyleSheetSkin(Me)
            manager.ID = "RadAjaxManager1"
            ' This timeout is passed as a plain attribute, not a typed property. The typed
            ' one-hour limit is the one set on RadScriptManager1.
            CType(manager, IAttributeAccessor).SetAttribute("AsyncPostBackTimeout", "3600")
            ' onRequestStart turns AJAX off whenever the event target's ID contains ExportButton.
            ' That substring also matches ExportButton2, so both export links do a full postback.
            ' The full postback lets the exported spreadsheet come back as a normal download
            ' instead of a partial-page response.
            manager.ClientEvents.OnRequestStart = "onRequestStart"

            ' Maps ExportButton to a refresh of RadGrid1 behind AjaxLoadingPanel1. onRequestStart
            ' still switches the click itself to a full postback on the client.
            Dim exportSetting As New AjaxSetting()
            exportSetting.AjaxControlID = "ExportButton"
            Dim exportUpdated As New AjaxUpdatedControl()
            exportUpdated.ControlID = "RadGrid1"
            exportUpdated.LoadingPanelID = "AjaxLoadingPanel1"
            exportSetting.UpdatedControls.Add(exportUpdated)
            manager.AjaxSettings.Add(exportSetting)

            ' Same mapping for ExportButton2, but without a loading panel. It too is turned into a
            ' full postback by onRequestStart.
            Dim export2Setting As New AjaxSetting()
            export2Setting.AjaxControlID = "ExportButton2"
            Dim export2Updated As New AjaxUpdatedControl()
            export2Updated.ControlID = "RadGrid1"
            export2Setting.UpdatedControls.Add(export2Updated)
            manager.AjaxSettings.Add(export2Setting)

            Return manager
        End Function

        Private Function BuildImage1() As System.Web.UI.WebControls.Image
            Dim img As New System.Web.UI.WebControls.Image()
            Image1 = img
            img.ApplyStyleSheetSkin(Me)
            img.ID = "Image1"
            img.ImageUrl = "~/images/black-reporting-16.png"
            img.ImageAlign = ImageAlign.Baseline
            Return img
        End Function

        ''' <summary>
        ''' ReportName and ReportDescription have no text in markup, so they render empty until
        ''' their Text is set.
        ''' </summary>
        Private Function BuildReportName() As Label
            Dim lbl As New Label()
            ReportName = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "ReportName"
            Return lbl
        End Function

        Private Function BuildReportDescription() As Label
            Dim lbl As New Label()
            ReportDescription = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "ReportDescription"
            Return lbl
        End Function

        Private Function BuildAlertLabel() As Label
            Dim lbl As New Label()
            AlertLabel = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "AlertLabel"
            Return lbl
        End Function

        ''' <summary>
        ''' Hidden by default. With Visible False neither the div nor AlertLabel is rendered at all,
        ''' so a message shows only after AlertDiv.Visible is set to True.
        ''' </summary>
        Private Function BuildAlertDiv() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            AlertDiv = div
            div.ID = "AlertDiv"
            div.Visible = False
            Dim parser As IParserAccessor = div
            ' Puts a line break and a red info icon ahead of AlertLabel inside the alert block.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                <br />" & vbCrLf &
                "                                <img src=""/images/red-info-16.png"" />&nbsp;"))
            parser.AddParsedSubObject(BuildAlertLabel())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
            Return div
        End Function

        ''' <summary>
        ''' Heading shown above the user or group box. Its text is empty in markup.
        ''' </summary>
        Private Function BuildUserGroupLabel() As Label
            Dim lbl As New Label()
            UserGroupLabel = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "UserGroupLabel"
            Return lbl
        End Function

        ''' <summary>
        ''' Template builder run for each drop-down row of UsersSecurityGroups. The literal holds
        ''' two static strings and one data-bound slot, and renders static 0, then bound 0, then
        ''' static 1, so the encoded name sits between the two whitespace strings.
        ''' </summary>
        Private Sub BuildDropDownItemTemplate(container As Control)
            Dim literal As New DataBoundLiteralControl(2, 1)
            literal.TemplateControl = Me
            literal.SetStaticString(0, vbCrLf & "                                                    ")
            literal.SetStaticString(1, vbCrLf & "                                                ")
            ' The name is filled in on the DataBinding event, which fires for each row when the
            ' box binds its results.
            AddHandler literal.DataBinding, AddressOf DataBindDisplayName
            CType(container, IParserAccessor).AddParsedSubObject(literal)
        End Sub

        ''' <summary>
        ''' Puts the row's DisplayName into the bound slot, HTML-encoded, so a name such as A&lt;B
        ''' shows as text and is not parsed as markup.
        ''' </summary>
        Public Sub DataBindDisplayName(sender As Object, e As EventArgs)
            Dim literal As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            ' DirectCast throws InvalidCastException when the literal's binding container is not a
            ' drop-down item, so this handler only works inside this template.
            Dim item As Telerik.Web.UI.AutoCompleteBox.DropDownItem = DirectCast(literal.BindingContainer, Telerik.Web.UI.AutoCompleteBox.DropDownItem)
            literal.SetDataBoundString(0, HttpUtility.HtmlEncode(DataBinder.Eval(item.DataItem, "DisplayName")))
        End Sub

        Private Function BuildUsersSecurityGroups() As RadAutoCompleteBox
            Dim box As New RadAutoCompleteBox()
            UsersSecurityGroups = box
            box.ApplyStyleSheetSkin(Me)
            ' Each drop-down row is built by BuildDropDownItemTemplate, which shows the same
            ' DisplayName field named in DataTextField below.
            box.DropDownItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildDropDownItemTemplate))
            box.ID = "UsersSecurityGroups"
            box.Width = New Unit(323.0R, UnitType.Pixel)
            box.DropDownWidth = New Unit(323.0R, UnitType.Pixel)
            box.DropDownHeight = New Unit(400.0R, UnitType.Pixel)
            box.Skin = "Metro"
            ' Limits each search to at most 50 matches in the drop-down list.
            box.MaxResultCount = 50
            box.ShowLoadingIcon = True
            CType(box, IAttributeAccessor).SetAttribute("DropDownSettings-CssClass", "SearchWordWrap")
            box.DataTextField = "DisplayName"
            ' Token input, single selection and no custom entries together mean the user can pick
            ' only one existing entry. onLoad adds a client check that blocks typing once that
            ' token is present.
            box.AllowCustomEntry = False
            box.InputType = RadAutoCompleteInputType.Token
            box.TextSettings.SelectionMode = RadAutoCompleteSelectionMode.Single
            ' onLoad runs each time the box is created on the client, including after a postback
            ' re-renders it. It calls HideLoadingImage, which clears the spinner RunReport showed,
            ' and cancels keypresses while the box already holds an entry.
            box.OnClientLoad = "onLoad"
            ' Choosing an entry posts back at once, so the server sees the selection before Run
            ' Report is clicked.
            box.AutoPostBack = True
            Return box
        End Function

        ''' <summary>
        ''' Site filter. Because AutoPostBack is True and CausesValidation is False, each change
        ''' posts back without running validators.
        ''' </summary>
        Private Function BuildSites() As RadComboBox
            Dim combo As New RadComboBox()
            Sites = combo
            combo.ApplyStyleSheetSkin(Me)
            combo.ID = "Sites"
            combo.Skin = "Metro"
            combo.Width = New Unit(225.0R, UnitType.Pixel)
            combo.MaxHeight = New Unit(300.0R, UnitType.Pixel)
            ' The list is wider than the 225-pixel box and NoWrap keeps each entry on one line, so
            ' long site names show in full.
            combo.DropDownWidth = New Unit(334.0R, UnitType.Pixel)
            combo.NoWrap = True
            combo.AutoPostBack = True
            combo.CausesValidation = False
            ' A Contains filter matches anywhere in the text: typing "lon" keeps both "London" and
            ' "Barcelona". Custom text is refused, so only listed sites can be chosen.
            combo.Filter = RadComboBoxFilter.Contains
            combo.AllowCustomText = False
            combo.MarkFirstMatch = False
            Return combo
        End Function

        ''' <summary>
        ''' Time-range filter with a fixed item list. Because AutoPostBack is False, the choice is
        ''' only sent with the next postback, such as Run Report.
        ''' </summary>
        Private Function BuildDuration() As RadComboBox
            Dim combo As New RadComboBox()
            Duration = combo
            combo.ApplyStyleSheetSkin(Me)
            combo.ID = "Duration"
            combo.Skin = "Metro"
            combo.Width = New Unit(120.0R, UnitType.Pixel)
            combo.AutoPostBack = False
            combo.MaxHeight = New Unit(300.0R, UnitType.Pixel)
            combo.CausesValidation = False
            combo.Filter = RadComboBoxFilter.Contains
            combo.AllowCustomText = False
            combo.MarkFirstMatch = False

            Dim item As RadComboBoxItem

            ' Each value is the month count from its label, for example Past 1.5 Years is 18. This
            ' Month uses 0, which sets the calendar month apart from the rolling Past 30 Days at
            ' 1.
            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "This Month"
            item.Value = "0"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 30 Days"
            item.Value = "1"
            ' Past 30 Days is preselected, so a first run that leaves this box alone sends the
            ' value 1.
            item.Selected = True
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 3 Months"
            item.Value = "3"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 6 Months"
            item.Value = "6"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past Year"
            item.Value = "12"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 1.5 Years"
            item.Value = "18"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 2 Years"
            item.Value = "24"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 2.5 Years"
            item.Value = "30"
            combo.Items.Add(item)

            item = New RadComboBoxItem()
            item.ApplyStyleSheetSkin(Me)
            item.Text = "Past 3 Years"
            item.Value = "36"
            combo.Items.Add(item)

            Return combo
        End Function

        Private Function BuildRunReportButton() As LinkButton
            Dim button As New LinkButton()
            RunReportButton = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "RunReportButton"
            button.CssClass = "stLink2"
            ' RunReport shows SearchLoadingImage and returns no value, so the click still posts
            ' back normally. The spinner stays visible until onLoad hides it after the response.
            button.OnClientClick = "RunReport();"
            CType(button, IParserAccessor).AddParsedSubObject(New LiteralControl("Run Report"))
            Return button
        End Function

        ''' <summary>
        ''' First filter set: a single table row with the user or group box, the site list, the
        ''' duration list and a run button. It is visible by default, while ExpiryingPasswordsReport
        ''' is not. Both sets are built on every request, and only their Visible flags decide which
        ''' one renders.
        ''' </summary>
        Private Function BuildStandardReportFilters() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            StandardReportFilters = div
            div.ID = "StandardReportFilters"
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            <table>" & vbCrLf &
                "                                <tr>" & vbCrLf &
                "                                    <td style=""vertical-align: top;"">" & vbCrLf &
                "                                        <div style=""padding-bottom: 3px; font-weight: bold;"">"))
            parser.AddParsedSubObject(BuildUserGroupLabel())
            parser.AddParsedSubObject(New LiteralControl("</div>" & vbCrLf & "                                            "))
            parser.AddParsedSubObject(BuildUsersSecurityGroups())
            parser.AddParsedSubObject(New LiteralControl("                                                          " & vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""width: 10px; vertical-align: top;""></td>" & vbCrLf &
                "                                    <td style=""vertical-align: top;"">" & vbCrLf &
                "                                        <div style=""padding-bottom: 3px; font-weight: bold;"">Site Location</div>" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildSites())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""width: 10px; vertical-align: top;""></td>" & vbCrLf &
                "                                    <td style=""vertical-align: top;"">" & vbCrLf &
                "                                        <div style=""padding-bottom: 3px; font-weight: bold;"">Duration</div>" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildDuration())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""width: 10px; vertical-align: top;""></td>" & vbCrLf &
                "                                    <td>" & vbCrLf &
                "                                        <br />" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildRunReportButton())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                </tr>" & vbCrLf &
                "                            </table>" & vbCrLf &
                "                            "))
            Return div
        End Function

        ''' <summary>
        ''' Multi-select list of password lists. Each item carries PasswordList as its text and
        ''' PasswordListID as its value.
        ''' </summary>
        Private Function BuildPasswordListComboBox() As RadComboBox
            Dim combo As New RadComboBox()
            PasswordListComboBox = combo
            combo.ApplyStyleSheetSkin(Me)
            combo.ID = "PasswordListComboBox"
            combo.Skin = "Metro"
            combo.Width = New Unit(300.0R, UnitType.Pixel)
            combo.AutoPostBack = False
            combo.MaxHeight = New Unit(300.0R, UnitType.Pixel)
            combo.CheckBoxes = True
            ' Check boxes plus a check-all box allow several lists to be chosen at once. With none
            ' checked, the box shows the EmptyMessage text instead.
            combo.EnableCheckAllItemsCheckBox = True
            combo.CausesValidation = False
            combo.DropDownWidth = New Unit(593.0R, UnitType.Pixel)
            combo.NoWrap = True
            combo.Filter = RadComboBoxFilter.Contains
            combo.AllowCustomText = False
            combo.MarkFirstMatch = False
            combo.EmptyMessage = "All Password Lists"
            combo.DataTextField = "PasswordList"
            combo.DataValueField = "PasswordListID"
            Return combo
        End Function

        ''' <summary>
        ''' Free-text number of days, defaulting to 30. It reaches the server as a string in Text.
        ''' </summary>
        Private Function BuildExpiringPasswordsPeriod() As TextBox
            Dim box As New TextBox()
            ExpiringPasswordsPeriod = box
            box.ApplyStyleSheetSkin(Me)
            box.ID = "ExpiringPasswordsPeriod"
            box.Width = New Unit(30.0R, UnitType.Pixel)
            box.AutoPostBack = False
            box.Text = "30"
            Return box
        End Function

        ''' <summary>
        ''' Unchecked by default and does not post back by itself, so its state only travels with
        ''' Run Report.
        ''' </summary>
        Private Function BuildQueryExpiredPasswords() As CheckBox
            Dim check As New CheckBox()
            QueryExpiredPasswords = check
            check.ApplyStyleSheetSkin(Me)
            check.ID = "QueryExpiredPasswords"
            check.Checked = False
            check.AutoPostBack = False
            Return check
        End Function

        Private Function BuildRunReportButton2() As LinkButton
            Dim button As New LinkButton()
            RunReportButton2 = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "RunReportButton2"
            button.CssClass = "stLink2"
            ' Inline style added as a plain attribute so it renders on the anchor tag.
            CType(button, IAttributeAccessor).SetAttribute("style", "padding-top: 3px;")
            ' RunReport2 shows SearchLoadingImage2. HideLoadingImage only hides
            ' SearchLoadingImage, so this spinner stays until the area is re-rendered from its
            ' initial display: none.
            button.OnClientClick = "RunReport2();"
            CType(button, IParserAccessor).AddParsedSubObject(New LiteralControl("Run Report"))
            Return button
        End Function

        ''' <summary>
        ''' Hidden with an inline display: none and not with Visible, so the element is still
        ''' rendered and RunReport2 can find it by ID.
        ''' </summary>
        Private Function BuildSearchLoadingImage2() As System.Web.UI.WebControls.Image
            Dim img As New System.Web.UI.WebControls.Image()
            SearchLoadingImage2 = img
            img.ApplyStyleSheetSkin(Me)
            img.ID = "SearchLoadingImage2"
            img.ImageUrl = "~/images/progress.gif"
            img.ImageAlign = ImageAlign.Baseline
            CType(img, IAttributeAccessor).SetAttribute("style", "display: none; padding-top: 15px; padding-left: 5px;")
            Return img
        End Function

        ''' <summary>
        ''' Second filter set, for expiring passwords. With Visible False, none of its controls,
        ''' including RunReportButton2 and SearchLoadingImage2, reach the browser until the div is
        ''' made visible.
        ''' </summary>
        Private Function BuildExpiryingPasswordsReport() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            ExpiryingPasswordsReport = div
            div.ID = "ExpiryingPasswordsReport"
            div.Visible = False
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                <table>" & vbCrLf &
                "                                <tr>" & vbCrLf &
                "                                    <td style=""vertical-align: top;"">" & vbCrLf &
                vbCrLf &
                "                                        <div style=""padding-bottom: 3px; font-weight: bold;"">Password List(s)</div>" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildPasswordListComboBox())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""vertical-align: top; width: 10px;""></td>" & vbCrLf &
                "                                    <td style=""vertical-align: top;"">" & vbCrLf &
                "                                        <div style=""padding-bottom: 3px; font-weight: bold;"">Passwords expiring in the next</div>" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildExpiringPasswordsPeriod())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                        day(s).&nbsp;" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildQueryExpiredPasswords())
            parser.AddParsedSubObject(New LiteralControl(" Also query passwords which have already expired." & vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""width: 5px; vertical-align: top;""></td>" & vbCrLf &
                "                                    <td>" & vbCrLf &
                "                                        <br />" & vbCrLf &
                "                                        "))
            parser.AddParsedSubObject(BuildRunReportButton2())
            parser.AddParsedSubObject(New LiteralControl("                                        " & vbCrLf &
                "                                    </td>" & vbCrLf &
                "                                    <td style=""width: 20px;"">"))
            parser.AddParsedSubObject(BuildSearchLoadingImage2())
            parser.AddParsedSubObject(New LiteralControl("</td>" & vbCrLf &
                "                                 </tr>" & vbCrLf &
                "                                </table>" & vbCrLf &
                "                            "))
            Return div
        End Function

        ''' <summary>
        ''' Shared spinner used by RunReport, ExportAlert and HideLoadingImage. FilterAdvice is
        ''' always rendered, so this element is present for either filter set.
        ''' </summary>
        Private Function BuildSearchLoadingImage() As System.Web.UI.WebControls.Image
            Dim img As New System.Web.UI.WebControls.Image()
            SearchLoadingImage = img
            img.ApplyStyleSheetSkin(Me)
            img.ID = "SearchLoadingImage"
            img.ImageUrl = "~/images/progress.gif"
            img.ImageAlign = ImageAlign.Baseline
            CType(img, IAttributeAccessor).SetAttribute("style", "display: none; padding-top: 5px; padding-left: 5px;")
            Return img
        End Function

        ''' <summary>
        ''' Hidden with an inline style. ExportAlert shows it with the spinner for 2.5 seconds.
        ''' </summary>
        Private Function BuildExportLabel() As Label
            Dim lbl As New Label()
            ExportLabel = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "ExportLabel"
            CType(lbl, IAttributeAccessor).SetAttribute("style", "display: none;")
            CType(lbl, IParserAccessor).AddParsedSubObject(New LiteralControl("&nbsp;&nbsp;Please wait...."))
            Return lbl
        End Function

        ''' <summary>
        ''' Note row that also hosts the shared spinner and the export wait label, so both appear
        ''' beside the filters.
        ''' </summary>
        Private Function BuildFilterAdvice() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            FilterAdvice = div
            div.ID = "FilterAdvice"
            CType(div, IAttributeAccessor).SetAttribute("style", "padding-top: 2px; padding-left: 3px;")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                                <table style=""padding: 0px; border: 0px;"">" & vbCrLf &
                "                                    <tr>" & vbCrLf &
                "                                        <td style=""width: 540px;""><strong>Note: </strong>Some of these report filters will be disabled, depending on the type of report selected.</td>" & vbCrLf &
                "                                        <td>"))
            parser.AddParsedSubObject(BuildSearchLoadingImage())
            parser.AddParsedSubObject(New LiteralControl("                                            " & vbCrLf &
                "                                        </td>" & vbCrLf &
                "                                        <td>"))
            parser.AddParsedSubObject(BuildExportLabel())
            parser.AddParsedSubObject(New LiteralControl("</td>" & vbCrLf &
                "                                    </tr>" & vbCrLf &
                "                                </table>" & vbCrLf &
                "                            "))
            Return div
        End Function

        ''' <summary>
        ''' Fieldset that wraps both filter sets and the advice row, in that render order, at a
        ''' fixed width of 820 pixels.
        ''' </summary>
        Private Function BuildReportFilter() As HtmlGenericControl
            Dim fieldset As New HtmlGenericControl("fieldset")
            ReportFilter = fieldset
            fieldset.ID = "ReportFilter"
            CType(fieldset, IAttributeAccessor).SetAttribute("style", "width: 820px;")
            Dim parser As IParserAccessor = fieldset
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                        <legend>Report Filters</legend>" & vbCrLf &
                "                        <div style=""padding-top: 10px; padding-left: 5px;"">" & vbCrLf &
                "                            "))
            parser.AddParsedSubObject(BuildStandardReportFilters())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "                            "))
            parser.AddParsedSubObject(BuildExpiryingPasswordsReport())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "                            "))
            parser.AddParsedSubObject(BuildFilterAdvice())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                        </div>" & vbCrLf &
                "                    "))
            Return fieldset
        End Function

        ''' <summary>
        ''' Results grid with paging, sorting, per-column filtering and a status bar.
        ''' </summary>
        Private Function BuildRadGrid1() As RadGrid
            Dim grid As New RadGrid()
            RadGrid1 = grid
            grid.ApplyStyleSheetSkin(Me)
            grid.ID = "RadGrid1"
            grid.AllowPaging = True
            grid.AllowSorting = True
            grid.AllowFilteringByColumn = True
            grid.ShowStatusBar = True
            grid.Skin = "Metro"
            ' Columns are generated from the bound data's fields, so one grid can show whatever
            ' columns a report returns. The ColumnCreated handler attached below is where each
            ' generated column can be adjusted.
            grid.AutoGenerateColumns = True
            ' Set as a plain attribute. Column resizing itself is turned on through
            ' ClientSettings.Resizing below.
            CType(grid, IAttributeAccessor).SetAttribute("AllowColumnResize", "True")
            ' Ten rows per page: with 95 rows the grid shows 10 pages, and the last one holds 5
            ' rows.
            grid.PageSize = 10
            ' With LINQ expressions off, the grid builds its filter expressions as strings suited
            ' to DataTable and DataView filtering.
            grid.EnableLinqExpressions = False

            Dim clientSettings As GridClientSettings = grid.ClientSettings
            clientSettings.AllowColumnsReorder = True
            ' With ReorderColumnsOnClient False, dragging a column sends the new order to the
            ' server, which applies it on the next render instead of only moving it in the
            ' browser.
            clientSettings.ReorderColumnsOnClient = False
            clientSettings.ColumnsReorderMethod = GridClientSettings.GridColumnsReorderMethod.Reorder
            clientSettings.EnableRowHoverStyle = True
            ' Rows cannot be selected, while hover highlighting stays on.
            clientSettings.Selecting.AllowRowSelect = False
            clientSettings.Resizing.AllowResizeToFit = True
            clientSettings.Resizing.AllowColumnResize = True
            clientSettings.Resizing.AllowRowResize = False
            ' Resizing a column does not resize the grid or clip cell text, and widths change only
            ' when the drag ends, not live.
            clientSettings.Resizing.ResizeGridOnColumnResize = False
            clientSettings.Resizing.ClipCellContentOnResize = False
            clientSettings.Resizing.EnableRealTimeResize = False

            ' IgnorePaging makes an export include every row, not just the 10 on the current page.
            ' ExportOnlyData drops controls and formatting, so the file holds plain values.
            grid.ExportSettings.IgnorePaging = True
            grid.ExportSettings.ExportOnlyData = True

            Dim filterMenu As GridFilterMenu = grid.FilterMenu
            filterMenu.Skin = "Metro"
            filterMenu.EnableTheming = True
            ' The filter menu collapses with an OutQuint easing over 200 milliseconds.
            filterMenu.CollapseAnimation.Type = AnimationType.OutQuint
            filterMenu.CollapseAnimation.Duration = 200

            ' Runs once for each column the grid creates, including the generated ones.
            AddHandler grid.ColumnCreated, AddressOf RadGrid1_ColumnCreated
            Return grid
        End Function

        ''' <summary>
        ''' Link back to the report list. CausesValidation False lets it post back without running
        ''' validators.
        ''' </summary>
        Private Function BuildReturnButton() As LinkButton
            Dim button As New LinkButton()
            ReturnButton = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "ReturnButton"
            button.CssClass = "stLink"
            button.CausesValidation = False
            CType(button, IParserAccessor).AddParsedSubObject(New LiteralControl("Return to Reports"))
            Return button
        End Function

        Private Function BuildExportButton() As LinkButton
            Dim button As New LinkButton()
            ExportButton = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "ExportButton"
            button.CssClass = "stLink"
            button.CausesValidation = False
            ' ExportAlert shows SearchLoadingImage and ExportLabel, then hides both after 2500 ms.
            ' A fixed timer is used because the download arrives through a full postback that
            ' keeps the current page open, so no load event fires to hide them.
            button.OnClientClick = "ExportAlert();"
            CType(button, IParserAccessor).AddParsedSubObject(New LiteralControl("Export to Excel"))
            Return button
        End Function

        Private Function BuildExportButton2() As LinkButton
            Dim button As New LinkButton()
            ExportButton2 = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "ExportButton2"
            button.CssClass = "stLink"
            button.CausesValidation = False
            ' Uses the same ExportAlert feedback as ExportButton. Here it differs only in ID and
            ' link text.
            button.OnClientClick = "ExportAlert();"
            CType(button, IParserAccessor).AddParsedSubObject(New LiteralControl("Export to Excel (97 - 2003)"))
            Return button
        End Function

        ''' <summary>
        ''' AJAX panel that holds all visible page content. Postbacks raised inside it, such as Run
        ''' Report or grid paging, refresh only the panel's contents.
        ''' </summary>
        Private Function BuildMainPanel() As RadAjaxPanel
            Dim panel As New RadAjaxPanel()
            MainPanel = panel
            panel.ApplyStyleSheetSkin(Me)
            panel.ID = "MainPanel"
            ' The 100% width and height only fill the window because the head style sets html,
            ' body and form to full height.
            panel.Width = New Unit(100.0R, UnitType.Percentage)
            panel.Height = New Unit(100.0R, UnitType.Percentage)
            panel.CssClass = "mainPanel"
            Dim parser As IParserAccessor = panel
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                <div id=""innerPageContainer"" class=""innerPageContainer"" style=""overflow: auto; height: 100%;"">" & vbCrLf &
                "                    <div id=""paddingContainer"" class=""paddingContainer"">" & vbCrLf &
                "                        <div class=""title"">"))
            parser.AddParsedSubObject(BuildImage1())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;Passwordstate Reporting</div> " & vbCrLf &
                "                        <div class=""line"" style=""width: 265px;""></div>   " & vbCrLf &
                "                            <strong>Report Name: </strong>"))
            parser.AddParsedSubObject(BuildReportName())
            parser.AddParsedSubObject(New LiteralControl("<br />" & vbCrLf &
                "                            <strong>Report Description: </strong>"))
            parser.AddParsedSubObject(BuildReportDescription())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            <br />" & vbCrLf &
                "                            "))
            ' The alert block sits between the report description and the filters, so a message
            ' appears above the filter fieldset.
            parser.AddParsedSubObject(BuildAlertDiv())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            <br />" & vbCrLf &
                "                             " & vbCrLf &
                "                        "))
            parser.AddParsedSubObject(BuildReportFilter())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                             " & vbCrLf &
                "                      <br /><br />" & vbCrLf &
                "               " & vbCrLf &
                "                            "))
            ' The grid renders after the filters and before the return and export links.
            parser.AddParsedSubObject(BuildRadGrid1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            <div style=""margin-top: 8px;"">" & vbCrLf &
                "                                "))
            parser.AddParsedSubObject(BuildReturnButton())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;|&nbsp;" & vbCrLf & "                                "))
            parser.AddParsedSubObject(BuildExportButton())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;|&nbsp;" & vbCrLf & "                                "))
            parser.AddParsedSubObject(BuildExportButton2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            </div>" & vbCrLf &
                "                        </div>" & vbCrLf &
                "                    </div>" & vbCrLf &
                "            "))
            Return panel
        End Function

        ''' <summary>
        ''' Spinner shown inside AjaxLoadingPanel1. Its inline display: block makes it visible
        ''' whenever the loading panel itself is shown.
        ''' </summary>
        Private Function BuildImage2() As System.Web.UI.WebControls.Image
            Dim img As New System.Web.UI.WebControls.Image()
            Image2 = img
            img.ApplyStyleSheetSkin(Me)
            img.ID = "Image2"
            img.ImageUrl = "~/images/progress.gif"
            img.ImageAlign = ImageAlign.Baseline
            CType(img, IAttributeAccessor).SetAttribute("style", "display: block; padding-top: 5px; padding-left: 5px;")
            Return img
        End Function

        ''' <summary>
        ''' Sits outside MainPanel, so it is not replaced when the panel updates and can cover
        ''' RadGrid1 while an AJAX request runs.
        ''' </summary>
        Private Function BuildAjaxLoadingPanel1() As RadAjaxLoadingPanel
            Dim loadingPanel As New RadAjaxLoadingPanel()
            AjaxLoadingPanel1 = loadingPanel
            loadingPanel.ApplyStyleSheetSkin(Me)
            loadingPanel.ID = "AjaxLoadingPanel1"
            loadingPanel.Skin = "Metro"
            ' A transparency of 100 makes the panel's background fully see-through, so only the
            ' centred spinner shows over the grid.
            loadingPanel.BackgroundTransparency = 100
            loadingPanel.BackgroundPosition = AjaxLoadingPanelBackgroundPosition.Center
            CType(loadingPanel, IAttributeAccessor).SetAttribute("style", "margin-top: -30px; margin-left: auto;")
            CType(loadingPanel, IParserAccessor).AddParsedSubObject(BuildImage2())
            Return loadingPanel
        End Function

        ''' <summary>
        ''' Builds the form. The script manager is added first, ahead of the AJAX manager and
        ''' MainPanel, because controls that issue partial postbacks need it earlier in the tree.
        ''' </summary>
        Private Function BuildForm1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildRadScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildRadAjaxManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "        <div id=""outerPageContainer"" class=""outerPageContainer"">" & vbCrLf &
                "            "))
            parser.AddParsedSubObject(BuildMainPanel())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "        </div>" & vbCrLf &
                "        " & vbCrLf &
                "        "))
            parser.AddParsedSubObject(BuildAjaxLoadingPanel1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "    "))
            Return form
        End Function

        ''' <summary>
        ''' Root of the control tree: sets page-level options, then adds the doctype, the head from
        ''' BuildHead1, and the body with the form from BuildForm1.
        ''' </summary>
        Private Sub BuildControlTree(page As admin_reporting_datareport_aspx)
            ' Always encrypts view state, whether or not any control asks for it.
            page.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            ' Runs the culture setup before any control is created, so controls built below use
            ' the page's culture.
            InitializeCulture()
            Dim parser As IParserAccessor = page
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf &
                "<!DOCTYPE html>" & vbCrLf &
                vbCrLf &
                "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(BuildHead1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildForm1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        ''' <summary>
        ''' Called by the page framework before any other lifecycle event. The base call comes
        ''' first, the resource pointer is set before anything renders, and the tree is built before
        ''' Init so every control takes part in the lifecycle.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' RenderStyleCodeBlock reads from this pointer through WriteUTF8ResourceString, so it
            ' has to be set before the page renders.
            Me.SetStringResourcePointer(stringResource, 0)
            BuildControlTree(Me)
            ' Turns on request validation for Form, QueryString and Cookies. After this, reading a
            ' value that holds markup-like input such as <script> throws
            ' HttpRequestValidationException.
            Request.ValidateInput()
        End Sub

        ''' <summary>
        ''' Returns a fixed per-type value that the page framework mixes into view state validation.
        ''' Changing it makes view state posted from pages rendered earlier fail validation.
        ''' </summary>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 916382969
        End Function

    End Class

End Namespace
