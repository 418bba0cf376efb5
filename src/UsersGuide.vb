' Shows an in-app user's guide as a list of eight help topics. Each topic is drawn as a picture, a
' titled group box and multi-paragraph text built with a StringBuilder. Choosing a topic in
' ListBox1 draws that topic's first page and resets the zero-based page index, which is kept as
' text in LBL_CurPage. The Next and Previous links read that index, step it by one, redraw the
' matching page of the selected topic and write the new index back. Topics 3 to 6 span several
' pages, while the others are single pages with the paging links hidden. Closing the form ends the
' application when no other form remains open.
Imports System.Text

''' <summary>
''' The only paging state is the digit string in LBL_CurPage together with ListBox1.SelectedIndex,
''' so all three drawing handlers must agree on which topic index and page number map to which
''' picture, title and text.
''' </summary>
Public Class UsersGuide

  ''' <summary>
  ''' Handles every way this form closes, including the Exit link, and decides whether closing it
  ''' should shut down the whole program.
  ''' </summary>
  Private Sub UsersGuide_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    ' While this handler runs, the closing form still counts in Application.OpenForms, so a count
    ' of one means it is the last form open. A close already caused by Application.Exit is
    ' excluded so that Exit is not called again during shutdown.
    If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
      Application.Exit()
    End If

  End Sub

  ''' <summary>
  ''' Prepares the guide when it first loads so the user lands on the first topic with the list
  ''' ready for arrow-key navigation.
  ''' </summary>
  Private Sub UsersGuide_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    'Users Guide form load (focuses help topic listbox)
    TextBox1.Clear()
    ' Setting the index raises SelectedIndexChanged when the value changes, and that handler fills
    ' the picture, title and text for topic 0, so Load does not draw anything itself.
    ListBox1.SelectedIndex = 0
    ' Gives the list keyboard focus so Up and Down arrows move between topics straight away.
    ListBox1.Select()

  End Sub

#Region "Listbox Controls"

  ''' <summary>
  ''' Draws the first page of whichever topic is now selected. Each case sets the picture, fills a
  ''' StringBuilder, sets the paging links and the group box title, and then the text is assigned in
  ''' one step at the end.
  ''' </summary>
  Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

    'Instantiate help text
    Me.Cursor = Cursors.WaitCursor
    TextBox1.Clear()
    ' A topic change always starts at page index 0, so the Next and Previous handlers step from a
    ' known position for the new topic.
    LBL_CurPage.Text = "0"
    ' Each paragraph is written with AppendLine plus a trailing vbCrLf, which leaves one blank
    ' line between paragraphs; the leading AppendLine("") adds one blank line at the top of the
    ' text box.
    Dim SB As New StringBuilder

    ' The index is compared as a string, so case "0" through "7" must follow the order of the
    ' items in ListBox1; reordering the list items changes which text each one shows.
    Select Case ListBox1.SelectedIndex.ToString
      ' Topic 0 is a single introduction page, so both paging links are disabled and hidden.
      Case "0"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg00

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("Welcome to SoltaNor IxbeBex, the lightweight and user-friendly approach to exporting data from QuickBooks." & vbCrLf)
        SB.AppendLine("IxbeBex offers over 40 unique export functions, spanning the most commonly used list and transaction tables in QuickBooks.  This guide outlines the use of these functions and addresses common questions regarding IxbeBex’s design, controls, and capabilities." & vbCrLf)
        SB.AppendLine("The user’s guide can be accessed at any time under the Help menu. If you are new to IxbeBex, please take a moment to click through the topics listed to the left." & vbCrLf)

        'Set help tracking / paging
        LNK_Next.Enabled = False
        ' Single-page topics disable both links as well as hiding them, so neither paging handler
        ' can be triggered for them.
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Introduction"
        Me.LNK_Next.Visible = False
        Me.LNK_Previous.Visible = False

      ' Topic 1 is a single page listing supported editions, with paging hidden like topic 0.
      Case "1"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg10b

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("IxbeBex is compatible with QuickBooks Pro, Premier, and Enterprise Editions 2003 and later (US).  United Kingdom and Canada Editions 2008 and later are also supported." & vbCrLf)
        SB.AppendLine("This version of IxbeBex does not support QuickBooks SimpleStart, Point-of-Sale, Online, or Mac Editions.")

        'Set help tracking / paging
        LNK_Next.Enabled = False
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Supported QuickBooks Versions"
        Me.LNK_Next.Visible = False
        Me.LNK_Previous.Visible = False

      ' Topic 2 is a single page that walks through the numbered controls in the picture, so the
      ' numbers in the text must match the image HelpImg20.
      Case "2"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg20

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("IxbeBex's primary interface contains the controls necessary to build and process your export requests. Listed from left to right, IxbeBex’s controls are as follows:" & vbCrLf)
        SB.AppendLine("1. Target Table - Use to specify a QuickBooks table from which to export records." & vbCrLf)
        SB.AppendLine("2. Export Status - Displays the processing status of an export request once underway." & vbCrLf)
        SB.AppendLine("3. Field Settings - Use to toggle which fields from the target table will be included or excluded from your export request." & vbCrLf)
        SB.AppendLine("4. Date Range - Use to specify a date range when exporting transactions." & vbCrLf)
        SB.AppendLine("5. Line Items - Use to include or exclude line items. A given invoice or bill record, for example, may include several line items." & vbCrLf)
        SB.AppendLine("6. User-Defined Fields - Use to include or exclude any custom fields used by the target table." & vbCrLf)
        SB.AppendLine("7. Cancel & Export Buttons - Click Export to submit or Cancel to abort your export request.")

        'Set help tracking / paging
        LNK_Next.Enabled = False
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "IxbeBex Controls"
        Me.LNK_Next.Visible = False
        Me.LNK_Previous.Visible = False

      ' Topic 3 is the first of five pages (indexes 0 to 4); the Next handler draws pages 1 to 4
      ' and the Previous handler draws pages 0 to 3.
      Case "3"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg30

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("With few limitations, IxbeBex supports the export of records from any list or transaction table in QuickBooks." & vbCrLf)
        SB.AppendLine("To begin your export, use the Target Table dropdown list to specify a table from which to export records." & vbCrLf)
        SB.AppendLine("Please click ‘Next Page’ below.")

        'Set help tracking / paging
        LNK_Next.Enabled = True
        ' On the first page Previous stays visible but disabled, so the paging area keeps the same
        ' layout across every page of a multi-page topic.
        LNK_Previous.Enabled = False
        ' The title shows the index plus one, so index 0 is "Page 1 of 5"; the total in the title
        ' has to match the number of pages the Next handler can draw.
        Me.GroupBox1.Text = "Export Processing - Page 1 of 5"
        Me.LNK_Next.Visible = True
        Me.LNK_Previous.Visible = True

      ' Topic 4 has four pages (indexes 0 to 3), and this is its first page.
      Case "4"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg40

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("When your export is complete, IxbeBex will open a record viewer window to display your export results." & vbCrLf)
        SB.AppendLine("Use this window to review, filter, or output your results to Excel or CSV file." & vbCrLf)
        SB.AppendLine("Please click ‘Next Page’ below.")

        'Set help tracking / paging
        LNK_Next.Enabled = True
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Export Results - Page 1 of 4"
        Me.LNK_Next.Visible = True
        Me.LNK_Previous.Visible = True

      ' Topic 5 has two pages (indexes 0 and 1); page 1 holds the field-type descriptions and the
      ' abbreviation table.
      Case "5"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg50

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("For a more specific export request, select a target table of interest then click the Field Settings tab." & vbCrLf)
        SB.AppendLine("The fields listed under Field Settings are unique to each supported table, and any unchecked fields will be excluded from from your export results." & vbCrLf)
        SB.AppendLine("Note: For your convenience, IxbeBex will automatically save your field selections for each table." & vbCrLf)
        SB.AppendLine("Click ‘Next Page’ below.")

        'Set help tracking / paging
        LNK_Next.Enabled = True
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Field Settings - Page 1 of 2"
        Me.LNK_Next.Visible = True
        Me.LNK_Previous.Visible = True

      ' Topic 6 has two pages (indexes 0 and 1) of connection troubleshooting steps.
      Case "6"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg70

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("QuickBooks may reject your connection request for a number of reasons, most commonly as a result of unacknowledged dialogue boxes, restrictive integrated application or user profile settings, or an outdated plugin connectivity framework." & vbCrLf)
        SB.AppendLine("In most cases, QuickBooks will explain itself after rejecting a connection request and will often offer detailed instructions in the form of a message box." & vbCrLf)
        SB.AppendLine("To troubleshoot a failed connection, first verify that QuickBooks is open and responsive and close any pop-up messages, reminders, or other dialogue boxes awaiting your acknowledgement." & vbCrLf)
        SB.AppendLine("Please click ‘Next Page’ below.")

        'Set help tracking / paging
        LNK_Next.Enabled = True
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Troubleshooting - Page 1 of 2"
        Me.LNK_Next.Visible = True
        Me.LNK_Previous.Visible = True

      ' Topic 7 is a single closing page with paging hidden.
      Case "7"
        'Set help topic picture
        PictureBox1.Image = My.Resources.HelpImg80

        'Set help text
        SB.AppendLine("")
        SB.AppendLine("Thanks again for downloading IxbeBex for QuickBooks by SoltaNor Technologies." & vbCrLf)
        SB.AppendLine("Should you have any questions or concerns regarding the use of IxbeBex, feel free to contact Tech Support at www.soltanor.com." & vbCrLf)
        SB.AppendLine("We welcome your feedback and hope that this tool serves you well." & vbCrLf)
        SB.AppendLine(" - The SoltaNor Team")

        'Set help tracking / paging
        LNK_Next.Enabled = False
        LNK_Previous.Enabled = False
        Me.GroupBox1.Text = "Support and Feedback"
        Me.LNK_Next.Visible = False
        Me.LNK_Previous.Visible = False

      ' Any other index, such as -1 when no item is selected, hides both links and leaves without
      ' drawing text.
      Case Else
        Me.LNK_Next.Visible = False
        Me.LNK_Previous.Visible = False
        Exit Sub

    End Select

    ' The text box is filled once from the finished builder rather than paragraph by paragraph, so
    ' it is redrawn only once.
    TextBox1.Text = SB.ToString
    SB = Nothing
    ' Restores the pointer that was set to the wait cursor at the start of the handler.
    Me.Cursor = Cursors.Default

  End Sub

  ''' <summary>
  ''' Closes the guide and returns the Start form to a normal window.
  ''' </summary>
  Private Sub LNK_Exit_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LNK_Exit.LinkClicked

    ' Close raises FormClosing, which ends the application if this was the only form open.
    Me.Close()
    ' Un-minimizes or un-maximizes Start so the user comes back to it in its normal window size.
    Start.WindowState = FormWindowState.Normal

  End Sub

#End Region

#Region "Previous Button"

  ''' <summary>
  ''' Steps back one page in the current topic. It redraws the picture, title and text for index
  ''' CurPage - 1 and stores that index in LBL_CurPage. It relies on the label holding digits only,
  ''' which all three drawing handlers guarantee, because CType raises InvalidCastException for a
  ''' non-numeric string.
  ''' </summary>
  Private Sub LNK_Previous_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LNK_Previous.LinkClicked

    'User's Guide previous button: Decrements help paragraph list, enables help navigation buttons as necessary, and updates image and text as applicable
    Dim CurPage As Integer = CType(Me.LBL_CurPage.Text, Integer)

    'Verify we can go back
    If CurPage = 0 Then
      ' At index 0 there is no earlier page, so it returns before changing the cursor or clearing
      ' the text.
      Exit Sub
    End If

    'Set function processing
    Me.Cursor = Cursors.WaitCursor

    'Subtract one from the current page
    Dim NewPage As Integer = CurPage - 1

    'Toggle previous button state (at beginning, do not allow users to click back)
    If NewPage = 0 Then
      ' Disables Previous when the target is the first page; the index-0 cases below also set this
      ' explicitly.
      LNK_Previous.Enabled = False
    End If

    '#########################################################################

    'Instantiate help text
    Dim SB As New StringBuilder
    ' Clears the text before the topic is matched, so it is rebuilt from scratch for the new page.
    TextBox1.Clear()

    ' The outer Select picks the topic and the inner one picks the target page, so every page must
    ' be written out again here for its topic.
    Select Case ListBox1.SelectedIndex.ToString
      ' Topic 3 going back can land on indexes 0 to 3; index 4 is reached only by Next.
      Case "3"
        'Update help text display & picture box
        Select Case NewPage.ToString
          ' Page index 0 repeats the first-page output of SelectedIndexChanged, including the
          ' visibility settings, so stepping back shows exactly what choosing the topic shows; the
          ' text exists in both places and must be edited in both.
          Case "0"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg30

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("With few limitations, IxbeBex supports the export of records from any list or transaction table in QuickBooks." & vbCrLf)
            SB.AppendLine("To begin your export, use the Target Table dropdown list to specify a table from which to export records." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = False
            Me.GroupBox1.Text = "Export Processing - Page 1 of 5"
            Me.LNK_Next.Visible = True
            Me.LNK_Previous.Visible = True

          ' Middle pages enable both links. Visibility was already set when the topic was chosen,
          ' so it is not set again here.
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg31

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("After you have selected a target table, the export options panels will be enabled if applicable to the selected table." & vbCrLf)
            SB.AppendLine("When exporting transactions, use the date range controls to limit your export to a specific time frame." & vbCrLf)
            SB.AppendLine("Most transactions and some lists include line items, which can be included in your export request if Include Line Items is toggled." & vbCrLf)
            SB.AppendLine("The Include Custom Fields toggle instructs your export request to scan for any user-defined fields used by the target table." & vbCrLf)
            SB.AppendLine("Your export request is now ready; click the Export button to submit your export request to QuickBooks." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 2 of 5"

          ' Example: with topic 3 selected and LBL_CurPage at "3", Previous gives NewPage 2, draws
          ' HelpImg32 with the title "Page 3 of 5", and then stores "2".
          Case "2"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg32

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("When processing your first export request, IxbeBex will display the Connection Settings window." & vbCrLf)
            SB.AppendLine("Simply specify the version of QuickBooks you're using and enter a connection name (any name will do), then click the Test Connection button." & vbCrLf)
            SB.AppendLine("If your Connection Test fails, first verify that QuickBooks is open and responsive. Should the connection failure persist, see the Troubleshooting section of this guide." & vbCrLf)
            SB.AppendLine("Note: Earlier versions of IxbeBex required that you specify the location of your Company File.  This step is no longer necessary as IxbeBex will automatically attempt to connect to any Company File presently open in QuickBooks." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 3 of 5"

          ' Index 3 is the second-to-last page of topic 3, so Next stays enabled and leads to the
          ' final page.
          Case "3"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg33

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("When Test Connection is clicked, IxbeBex will attempt to connect to the specified QuickBooks Company File. In response, QuickBooks will ask you whether or not (and to what degree) it is permitted to communicate with IxbeBex. This exchange is accomplished through the Integrated Application Permissions window." & vbCrLf)
            SB.AppendLine("Use the permissions window QuickBooks has displayed to select an access level which meets your needs, leave the last box unchecked (IxbeBex ignores sensitive fields), and click through any subsequent dialogue boxes." & vbCrLf)
            SB.AppendLine("Once complete, IxbeBex will notify you that your connection test was successful; click the Continue button to resume processing your export." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 4 of 5"

          ' An index outside 0 to 3 leaves without updating LBL_CurPage.
          Case Else
            Exit Sub

        End Select

      ' Topic 4 going back can land on indexes 0 to 2.
      Case "4"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "0"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg40

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("When your export is complete, IxbeBex will open a record viewer window to display your export results." & vbCrLf)
            SB.AppendLine("Use this window to review, filter, or output your results to Excel or CSV file." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = False
            Me.GroupBox1.Text = "Export Results - Page 1 of 4"
            Me.LNK_Next.Visible = True
            Me.LNK_Previous.Visible = True

          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg41

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("If your export request included line items, two record viewers will appear as to display records separately from their respective line items." & vbCrLf)
            SB.AppendLine("The easiest way to pair line items with their parent records is by referring to the ParentQBID field." & vbCrLf)
            SB.AppendLine("Click ‘Next Page’ below." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Results - Page 2 of 4"

          ' Index 2 is the third of four pages, reached from the last page at index 3.
          Case "2"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg42

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("If you are searching for a particular record or value, use the Quick Finder to scan every displayed column and row for the desired value." & vbCrLf)
            SB.AppendLine("This technique is a great way to categorize or investigate your export results. It can also be used to quickly pair line item records with their respective parent records." & vbCrLf)
            SB.AppendLine("To clear your search filter, hit backspace or clear any text in the Quick Finder." & vbCrLf)
            SB.AppendLine("Note: Doubleclick any cell to select its contents for copy/paste purposes." & vbCrLf)
            SB.AppendLine("Click ‘Next Page’ below." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Results - Page 3 of 4"

          Case Else
            Exit Sub

        End Select

      ' Topic 5 has only two pages, so going back always lands on index 0.
      Case "5"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "0"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg50

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("For a more specific export request, select a target table of interest then click the Field Settings tab." & vbCrLf)
            SB.AppendLine("The fields listed under Field Settings are unique to each supported table, and any unchecked fields will be excluded from from your export results." & vbCrLf)
            SB.AppendLine("Note: For your convenience, IxbeBex will automatically save your field selections for each table." & vbCrLf)
            SB.AppendLine("Click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = False
            Me.GroupBox1.Text = "Field Settings - Page 1 of 2"
            Me.LNK_Next.Visible = True
            Me.LNK_Previous.Visible = True

          Case Else
            Exit Sub

        End Select

      ' Topic 6 going back from its last page lands on index 0.
      Case "6"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "0"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg70

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("QuickBooks may reject your connection request for a number of reasons, most commonly as a result of unacknowledged dialogue boxes, restrictive integrated application or user profile settings, or an outdated plugin connectivity framework." & vbCrLf)
            SB.AppendLine("In most cases, QuickBooks will explain itself after rejecting a connection request and will often offer detailed instructions in the form of a message box." & vbCrLf)
            SB.AppendLine("To troubleshoot a failed connection, first verify that QuickBooks is open and responsive and close any pop-up messages, reminders, or other dialogue boxes awaiting your acknowledgement." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = False
            Me.GroupBox1.Text = "Troubleshooting - Page 1 of 2"
            Me.LNK_Next.Visible = True
            Me.LNK_Previous.Visible = True

          ' Index 1 is the last troubleshooting page, so Next is disabled and only Previous is
          ' left enabled.
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg71

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("Open the Edit/Preferences menu in QuickBooks and click the Integrated Applications icon." & vbCrLf)
            SB.AppendLine("Review your User and Company Preferences to verify that your company file and user account are permitted to interact with integrated applications such as IxbeBex." & vbCrLf)
            SB.AppendLine("Should you complete these steps and IxbeBex still does not work, let us know by opening a Tech Support request at www.soltanor.com. We’ll be glad to assist you." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = False
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Troubleshooting - Page 2 of 2"

          Case Else
            Exit Sub

        End Select

      ' Topics without multiple pages fall through here and leave without changes.
      Case Else
        Exit Sub

    End Select

    '#########################################################################

    'Update current page label
    LBL_CurPage.Text = NewPage.ToString

    ' The stored index is written only after a page case matched, so every Exit Sub path above
    ' leaves LBL_CurPage at its old value.
    TextBox1.Text = SB.ToString
    SB = Nothing
    Me.Cursor = Cursors.Default

  End Sub

#End Region

#Region "Next Button"

  ''' <summary>
  ''' Steps forward one page in the current topic by the same route as the Previous handler, writing
  ''' CurPage + 1 back to LBL_CurPage. It has no upper-bound guard of its own; it relies on the last
  ''' page of each topic disabling LNK_Next.
  ''' </summary>
  Private Sub LNK_Next_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LNK_Next.LinkClicked

    'User's Guide next button: Increments help paragraph list, enables help navigation buttons as necessary, and updates image and text as applicable
    Dim CurPage As Integer = CType(Me.LBL_CurPage.Text, Integer)
    ' The wait cursor is set before the topic is checked and is reset only at the end of the
    ' handler.
    Me.Cursor = Cursors.WaitCursor

    'Add one to the current page
    Dim NewPage As Integer = CurPage + 1

    'Instantiate help text
    Dim SB As New StringBuilder
    ' Clears the old page before building the next one.
    TextBox1.Clear()

    ' The same topic-then-page nesting as the Previous handler, but the target indexes start at 1
    ' because index 0 is drawn by SelectedIndexChanged.
    Select Case ListBox1.SelectedIndex.ToString
      ' Topic 3 going forward covers indexes 1 to 4, matching the "of 5" in its titles.
      Case "3"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg31

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("After you have selected a target table, the export options panels will be enabled if applicable to the selected table." & vbCrLf)
            SB.AppendLine("When exporting transactions, use the date range controls to limit your export to a specific time frame." & vbCrLf)
            SB.AppendLine("Most transactions and some lists include line items, which can be included in your export request if Include Line Items is toggled." & vbCrLf)
            SB.AppendLine("The Include Custom Fields toggle instructs your export request to scan for any user-defined fields used by the target table." & vbCrLf)
            SB.AppendLine("Your export request is now ready; click the Export button to submit your export request to QuickBooks." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 2 of 5"

          Case "2"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg32

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("When processing your first export request, IxbeBex will display the Connection Settings window." & vbCrLf)
            SB.AppendLine("Simply specify the version of QuickBooks you're using then enter a connection name (any name will do), then click the Test Connection button." & vbCrLf)
            SB.AppendLine("If your Connection Test fails, first verify that QuickBooks is open and responsive. Should the connection failure persist, see the Troubleshooting section of this guide." & vbCrLf)
            SB.AppendLine("Note: Earlier versions of IxbeBex required that you specify the location of your Company File.  This step is no longer necessary as IxbeBex will automatically attempt to connect to any Company File presently open in QuickBooks." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 3 of 5"

          Case "3"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg33

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("When Test Connection is clicked, IxbeBex will attempt to connect to the specified QuickBooks Company File. In response, QuickBooks will ask you whether or not (and to what degree) it is permitted to communicate with IxbeBex. This exchange is accomplished through the Integrated Application Permissions window." & vbCrLf)
            SB.AppendLine("Use the permissions window QuickBooks has displayed to select an access level which meets your needs, leave the last box unchecked (IxbeBex ignores sensitive fields), and click through any subsequent dialogue boxes." & vbCrLf)
            SB.AppendLine("Once complete, IxbeBex will notify you that your connection test was successful; click the Continue button to resume processing your export." & vbCrLf)
            SB.AppendLine("Please click ‘Next Page’ below.")

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 4 of 5"

          ' Index 4 is the last page of topic 3, so Next is disabled and only Previous stays
          ' enabled.
          Case "4"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg34

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("As QuickBooks can only respond to one export request at a time, IxbeBex’s export controls will be temporarily disabled until the export process completes." & vbCrLf)
            SB.AppendLine("Feel free to minimize IxbeBex while your export is being processed.  To abort your export request, simply click the Cancel button." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = False
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Processing - Page 5 of 5"

          Case Else
            Exit Sub

        End Select

      ' Topic 4 going forward covers indexes 1 to 3, matching the "of 4" in its titles.
      Case "4"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg41

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("If your export request included line items, two record viewers will appear as to display records separately from their respective line items." & vbCrLf)
            SB.AppendLine("The easiest way to pair line items with their parent records is by referring to the ParentQBID field." & vbCrLf)
            SB.AppendLine("Click ‘Next Page’ below." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Results - Page 2 of 4"

          Case "2"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg42

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("If you are searching for a particular record or value, use the Quick Finder to scan every displayed column and row for the desired value." & vbCrLf)
            SB.AppendLine("This technique is a great way to categorize or investigate your export results. It can also be used to quickly pair line item records with their respective parent records." & vbCrLf)
            SB.AppendLine("To clear your search filter, hit backspace or clear any text in the Quick Finder." & vbCrLf)
            SB.AppendLine("Note: Doubleclick any cell to select its contents for copy/paste purposes." & vbCrLf)
            SB.AppendLine("Click ‘Next Page’ below." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = True
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Results - Page 3 of 4"

          ' Index 3 is topic 4's last page, so Next is disabled here.
          Case "3"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg43

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("To output the displayed records to Excel or CSV file, click the export link at the bottom right of the record viewer." & vbCrLf)
            SB.AppendLine("You will be prompted to save your export file in CSV format, afterwhich Excel will automatically open your export results (if Excel is installed on your machine)." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = False
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Export Results - Page 4 of 4"

          Case Else
            Exit Sub

        End Select

      ' Topic 5 has a single forward step, to index 1.
      Case "5"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg51

            'Set help text
            SB.AppendLine("")
            ' Each field-type name is on its own line, followed by its description paragraph, in
            ' the same order the types are listed.
            SB.AppendLine("The Field Types displayed in the Field Settings grid provide you with additional information about a given field prior to export processing. Each Field Type used by IxbeBex is described below:" & vbCrLf)
            SB.AppendLine("Amount Fields:")
            SB.AppendLine("Fields which store a monetary or quantitative value, such as the SalesTaxAmount and SalesTaxPercent fields for a given invoice record." & vbCrLf)
            SB.AppendLine("Custom Fields:")
            SB.AppendLine("Fields whose names and values are user defined. These fields will be returned following export if you have defined and populated custom fields within the target table in QuickBooks." & vbCrLf)
            SB.AppendLine("Date/Time Fields:")
            SB.AppendLine("Fields which store a date and/or time value, such as the TxnDate field for a given bill record." & vbCrLf)
            SB.AppendLine("Derived Fields:")
            SB.AppendLine("Fields storing a descriptive value which QuickBooks has determined automatically. For example, the LongName field for a given customer record may read ‘CompanyABC:Job123:SubXYZ’ which is derived from the hierarchy used when ‘SubXYZ’ was entered as a new job in QuickBooks." & vbCrLf)
            SB.AppendLine("Detail Fields:")
            SB.AppendLine("Fields which store a descriptive value that can be easily modified, such as the Salutation field for a given employee record." & vbCrLf)
            SB.AppendLine("Reference Fields:")
            SB.AppendLine("Fields whose values refer to a record in another table in QuickBooks. For example, the Customer field for a given invoice record refers to a value stored in the customer table in QuickBooks." & vbCrLf)
            SB.AppendLine("True/False Fields:")
            SB.AppendLine("Fields which store either a true or false value, such as the IsActive field for a given vendor record." & vbCrLf)
            SB.AppendLine("Unique Fields:")
            SB.AppendLine("Unique values which are auto-assigned and used by QuickBooks to identify individual records. These fields are especially helpful when pairing the exported records of a transaction table with their corresponding line item records." & vbCrLf & vbCrLf)
            SB.AppendLine("The following abbreviations are used by IxbeBex and may appear in Field Settings and your export results:" & vbCrLf & vbCrLf)
            ' Each abbreviation is joined to its meaning with a tab, so the pairs line up in two
            ' columns in the text box.
            SB.AppendLine("Acc" & vbTab & "Accumulated")
            SB.AppendLine("Acct" & vbTab & "Account")
            SB.AppendLine("Addr" & vbTab & "Address")
            SB.AppendLine("Alt" & vbTab & "Alternate")
            SB.AppendLine("Amt" & vbTab & "Amount")
            SB.AppendLine("AP_" & vbTab & "Accounts Payable")
            SB.AppendLine("AR_" & vbTab & "Accounts Receivable")
            SB.AppendLine("Avg" & vbTab & "Average")
            SB.AppendLine("COGS_" & vbTab & "Cost of Goods Sold")
            SB.AppendLine("Desc" & vbTab & "Description")
            SB.AppendLine("Disc" & vbTab & "Discount")
            SB.AppendLine("Emp" & vbTab & "Employee")
            SB.AppendLine("Hrs" & vbTab & "Hours")
            SB.AppendLine("Inv" & vbTab & "Inventory")
            SB.AppendLine("L1" & vbTab & "Line One")
            SB.AppendLine("L2" & vbTab & "Line Two")
            SB.AppendLine("L3" & vbTab & "Line Three")
            SB.AppendLine("LI_" & vbTab & "Line Item")
            SB.AppendLine("Mfg" & vbTab & "Manufacturer")
            SB.AppendLine("Msg" & vbTab & "Message")
            SB.AppendLine("PO_" & vbTab & "Purchase Order")
            SB.AppendLine("Pref" & vbTab & "Preferred")
            SB.AppendLine("Pymt" & vbTab & "Payment")
            SB.AppendLine("QB" & vbTab & "QuickBooks")
            SB.AppendLine("QBID" & vbTab & "QuickBooksID")
            SB.AppendLine("Qty" & vbTab & "Quantity")
            SB.AppendLine("SaP_" & vbTab & "Items marked for Sales and Purchase")
            SB.AppendLine("SoP_" & vbTab & "Items marked for Sales or Purchase")
            SB.AppendLine("Txn" & vbTab & "Transaction")
            SB.AppendLine("ZIP" & vbTab & "Postal Code")

            'Set help tracking / paging
            LNK_Next.Enabled = False
            ' Index 1 is topic 5's last page, so only Previous stays enabled.
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Field Settings - Page 2 of 2"

          Case Else
            Exit Sub

        End Select

      ' Topic 6 has a single forward step, to index 1, which is its last page.
      Case "6"
        'Update help text display & picture box
        Select Case NewPage.ToString
          Case "1"
            'Set help topic picture
            PictureBox1.Image = My.Resources.HelpImg71

            'Set help text
            SB.AppendLine("")
            SB.AppendLine("Open the Edit/Preferences menu in QuickBooks and click the Integrated Applications icon." & vbCrLf)
            SB.AppendLine("Review your User and Company Preferences to verify that your company file and user account are permitted to interact with integrated applications such as IxbeBex." & vbCrLf)
            SB.AppendLine("Should you complete these steps and IxbeBex still does not work, let us know by opening a Tech Support request at www.soltanor.com. We’ll be glad to assist you." & vbCrLf)

            'Set help tracking / paging
            LNK_Next.Enabled = False
            LNK_Previous.Enabled = True
            Me.GroupBox1.Text = "Troubleshooting - Page 2 of 2"

          Case Else
            Exit Sub

        End Select

      ' Any other topic leaves without updating the stored page.
      Case Else
        Exit Sub

    End Select

    ' Example: with topic 4 at index "2", Next gives NewPage 3, draws HelpImg43 with the title
    ' "Page 4 of 4", disables Next, and then stores "3" here.
    LBL_CurPage.Text = NewPage.ToString
    TextBox1.Text = SB.ToString
    SB = Nothing
    ' Restores the pointer after a page has been drawn successfully.
    Me.Cursor = Cursors.Default

  End Sub

#End Region

End Class
