/*
 * A Windows Forms window that connects to a POP3 mail server through one shared Pop3Client, logs
 * in with the typed user name and password, and lists each message's number and subject. The
 * Connect button calls connect, checks isConnect, then calls login, and loads the message list
 * only if login succeeds. Each step appends a status line to the bottom text box. The Disconnect
 * button logs out and then closes the connection on the same client object.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using vbMail;

namespace vbMailClient
{
	public class Form1 : System.Windows.Forms.Form
	{
		[AccessedThroughProperty("Label3")]
		private Label _Label3;
		[AccessedThroughProperty("Button1")]
		private Button _Button1;
		[AccessedThroughProperty("Label2")]
		private Label _Label2;
		[AccessedThroughProperty("txtMessages")]
		private TextBox _txtMessages;
		[AccessedThroughProperty("Label1")]
		private Label _Label1;
		[AccessedThroughProperty("txtPassword")]
		private TextBox _txtPassword;
		[AccessedThroughProperty("txtUserName")]
		private TextBox _txtUserName;
		[AccessedThroughProperty("Button2")]
		private Button _Button2;
		[AccessedThroughProperty("GroupBox1")]
		private GroupBox _GroupBox1;
		[AccessedThroughProperty("txtServer")]
		private TextBox _txtServer;
		[AccessedThroughProperty("listMail")]
		private ListView _listMail;
		[AccessedThroughProperty("columnID")]
		private ColumnHeader _columnID;
		[AccessedThroughProperty("columnObject")]
		private ColumnHeader _columnObject;
		
		//Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;
		
		/// <summary>
		/// One client per form, reused by every connect and disconnect. The handlers read its
		/// isConnect, intMessageCount and strSubject fields after a call, so each read reflects
		/// only the most recent call that set it.
		/// </summary>
		private Pop3Client objPop;
		
		[STAThread]
		public static void Main()
		{
			// Runs the message loop on an STA thread, which Windows Forms needs, until this form
			// closes.
			Application.Run(new Form1());
		}

		public Form1()
		{
			
			// The client is built before InitializeComponent, so it exists before the Click
			// handlers are attached and before any click can reach it.
			this.objPop = new vbMail.Pop3Client();
			
			InitializeComponent();
		}
		
		//Form overrides dispose to clean up the component list.
		protected override void Dispose( bool disposing )
		{
			// Contained components are released only on an explicit Dispose, not when called from
			// the finalizer.
			if( disposing )
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		
		internal virtual TextBox txtServer
		{
			get
			{
				return this._txtServer;
			}
			// A synchronized setter locks on the form instance, so two threads assigning this
			// control at once cannot interleave.
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._txtServer != null)
				{
				}
				this._txtServer = value;
				if (this._txtServer != null)
				{
				}
			}
		}
		
		
		internal virtual TextBox txtUserName
		{
			get
			{
				return this._txtUserName;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._txtUserName != null)
				{
				}
				this._txtUserName = value;
				if (this._txtUserName != null)
				{
				}
			}
		}
		
		
		internal virtual TextBox txtPassword
		{
			get
			{
				return this._txtPassword;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._txtPassword != null)
				{
				}
				this._txtPassword = value;
				if (this._txtPassword != null)
				{
				}
			}
		}
		
		
		internal virtual Label Label1
		{
			get
			{
				return this._Label1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._Label1 != null)
				{
				}
				this._Label1 = value;
				if (this._Label1 != null)
				{
				}
			}
		}
		
		
		internal virtual Label Label2
		{
			get
			{
				return this._Label2;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._Label2 != null)
				{
				}
				this._Label2 = value;
				if (this._Label2 != null)
				{
				}
			}
		}
		
		
		internal virtual Label Label3
		{
			get
			{
				return this._Label3;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._Label3 != null)
				{
				}
				this._Label3 = value;
				if (this._Label3 != null)
				{
				}
			}
		}
		
		
		internal virtual GroupBox GroupBox1
		{
			get
			{
				return this._GroupBox1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._GroupBox1 != null)
				{
				}
				this._GroupBox1 = value;
				if (this._GroupBox1 != null)
				{
				}
			}
		}
		
		
		internal virtual Button Button1
		{
			get
			{
				return this._Button1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				// The handler is removed from the old button before the field is replaced and
				// added to the new one. Reassigning the button therefore moves the Click handler
				// instead of leaving it on both buttons.
				if (this._Button1 != null)
				{
					this._Button1.Click -= new EventHandler(this.Button1_Click);
				}
				this._Button1 = value;
				if (this._Button1 != null)
				{
					this._Button1.Click += new EventHandler(this.Button1_Click);
				}
			}
		}
		
		
		internal virtual TextBox txtMessages
		{
			get
			{
				return this._txtMessages;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._txtMessages != null)
				{
				}
				this._txtMessages = value;
				if (this._txtMessages != null)
				{
				}
			}
		}
		
		
		internal virtual Button Button2
		{
			get
			{
				return this._Button2;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				// Same detach-then-attach pattern as Button1, so Button2_Click stays bound to
				// exactly the current button.
				if (this._Button2 != null)
				{
					this._Button2.Click -= new EventHandler(this.Button2_Click);
				}
				this._Button2 = value;
				if (this._Button2 != null)
				{
					this._Button2.Click += new EventHandler(this.Button2_Click);
				}
			}
		}
		
		
		internal virtual ListView listMail
		{
			get
			{
				return this._listMail;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._listMail != null)
				{
				}
				this._listMail = value;
				if (this._listMail != null)
				{
				}
			}
		}
		
		
		internal virtual ColumnHeader columnID
		{
			get
			{
				return this._columnID;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._columnID != null)
				{
				}
				this._columnID = value;
				if (this._columnID != null)
				{
				}
			}
		}
		
		
		internal virtual ColumnHeader columnObject
		{
			get
			{
				return this._columnObject;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (this._columnObject != null)
				{
				}
				this._columnObject = value;
				if (this._columnObject != null)
				{
				}
			}
		}
		
		/// <summary>
		/// Controls are assigned through the properties rather than the fields. That is what runs
		/// the Button1 and Button2 setters and wires their Click events. Layout is suspended until
		/// all properties are set.
		/// </summary>
		[DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.txtServer = new System.Windows.Forms.TextBox();
			this.txtUserName = new System.Windows.Forms.TextBox();
			this.txtPassword = new System.Windows.Forms.TextBox();
			this.Label1 = new System.Windows.Forms.Label();
			this.Label2 = new System.Windows.Forms.Label();
			this.Label3 = new System.Windows.Forms.Label();
			this.GroupBox1 = new System.Windows.Forms.GroupBox();
			this.Button2 = new System.Windows.Forms.Button();
			this.Button1 = new System.Windows.Forms.Button();
			this.txtMessages = new System.Windows.Forms.TextBox();
			this.listMail = new System.Windows.Forms.ListView();
			this.columnID = new System.Windows.Forms.ColumnHeader();
			this.columnObject = new System.Windows.Forms.ColumnHeader();
			this.GroupBox1.SuspendLayout();
			this.SuspendLayout();
			//
			//txtServer
			//
			this.txtServer.Location = new System.Drawing.Point(80, 24);
			this.txtServer.Name = "txtServer";
			this.txtServer.Size = new System.Drawing.Size(176, 20);
			this.txtServer.TabIndex = 0;
			this.txtServer.Text = "";
			//
			//txtUserName
			//
			this.txtUserName.Location = new System.Drawing.Point(80, 64);
			this.txtUserName.Name = "txtUserName";
			this.txtUserName.Size = new System.Drawing.Size(176, 20);
			this.txtUserName.TabIndex = 1;
			this.txtUserName.Text = "";
			//
			//txtPassword
			//
			this.txtPassword.Location = new System.Drawing.Point(336, 64);
			this.txtPassword.Name = "txtPassword";
			this.txtPassword.Size = new System.Drawing.Size(216, 20);
			this.txtPassword.TabIndex = 2;
			this.txtPassword.Text = "";
			//
			//Label1
			//
			this.Label1.Location = new System.Drawing.Point(24, 24);
			this.Label1.Name = "Label1";
			this.Label1.Size = new System.Drawing.Size(48, 16);
			this.Label1.TabIndex = 3;
			this.Label1.Text = "Server";
			//
			//Label2
			//
			this.Label2.Location = new System.Drawing.Point(16, 64);
			this.Label2.Name = "Label2";
			this.Label2.Size = new System.Drawing.Size(64, 23);
			this.Label2.TabIndex = 4;
			this.Label2.Text = "User name";
			//
			//Label3
			//
			this.Label3.Location = new System.Drawing.Point(280, 64);
			this.Label3.Name = "Label3";
			this.Label3.Size = new System.Drawing.Size(56, 23);
			this.Label3.TabIndex = 5;
			this.Label3.Text = "Password";
			//
			//GroupBox1
			//
			this.GroupBox1.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.Button2,
				this.Button1,
				this.Label1,
				this.txtServer,
				this.Label2,
				this.txtUserName,
				this.Label3,
				this.txtPassword
			});
			this.GroupBox1.Location = new System.Drawing.Point(8, 8);
			this.GroupBox1.Name = "GroupBox1";
			this.GroupBox1.Size = new System.Drawing.Size(576, 100);
			this.GroupBox1.TabIndex = 6;
			this.GroupBox1.TabStop = false;
			this.GroupBox1.Text = "Connessione";
			//
			//Button2
			//
			this.Button2.Location = new System.Drawing.Point(368, 24);
			this.Button2.Name = "Button2";
			this.Button2.TabIndex = 7;
			this.Button2.Text = "Disconetti";
			//
			//Button1
			//
			this.Button1.Location = new System.Drawing.Point(280, 24);
			this.Button1.Name = "Button1";
			this.Button1.TabIndex = 6;
			this.Button1.Text = "Connetti";
			//
			//txtMessages
			//
			this.txtMessages.AllowDrop = true;
			this.txtMessages.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.txtMessages.Location = new System.Drawing.Point(0, 245);
			this.txtMessages.Multiline = true;
			this.txtMessages.Name = "txtMessages";
			this.txtMessages.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.txtMessages.Size = new System.Drawing.Size(592, 32);
			this.txtMessages.TabIndex = 7;
			this.txtMessages.Text = "";
			//
			//listMail
			//
			this.listMail.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
				this.columnID,
				this.columnObject
			});
			this.listMail.Location = new System.Drawing.Point(8, 112);
			this.listMail.Name = "listMail";
			this.listMail.Size = new System.Drawing.Size(576, 128);
			this.listMail.TabIndex = 8;
			this.listMail.View = System.Windows.Forms.View.Details;
			//
			//columnID
			//
			this.columnID.Text = "ID";
			//
			//columnObject
			//
			this.columnObject.Text = "Oggetto";
			this.columnObject.Width = 300;
			//
			//Form1
			//
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(592, 277);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.listMail,
				this.txtMessages,
				this.GroupBox1
			});
			this.Name = "Form1";
			this.Text = "Form1";
			this.GroupBox1.ResumeLayout(false);
			this.ResumeLayout(false);
			
		}
		
		
		private void Button1_Click(Object sender, EventArgs e)
		{
			// Success is read from isConnect afterwards rather than from a return value.
			objPop.connect(txtServer.Text);

			if (objPop.isConnect) {
				txtMessages.Text = txtMessages.Text + "UTENTE CONNESSO\r\n";
				// Login is tried only on a live connection, and its boolean result decides whether
				// the list is filled.
				if (objPop.login(txtUserName.Text, txtPassword.Text)) {
					txtMessages.Text = txtMessages.Text + "Login effettuato con successo\r\n";

					loadMessages();

				} else
                    txtMessages.Text = txtMessages.Text + "ERRORE NEL LOGIN\r\n";
            } else
			    txtMessages.Text = txtMessages.Text + "UTENTE NON CONNESSO\r\n";
			
		}
		
		private void Button2_Click(Object sender, EventArgs e)
		{
			// Logs out while the connection is still open, and only then closes it.
			objPop.logOut();
			objPop.closeConnection();
			txtMessages.Text = txtMessages.Text + "UTENTE DISCONNESSO\r\n";
		}
		
		private void loadMessages()
		{
			// Must run first because it sets intMessageCount, which bounds the loop below.
			objPop.mailboxStats();
			int first = 1;
			int count = objPop.intMessageCount;
			listMail.Items.Clear();
			// Message numbers run from 1 up to count inclusive. For example, a count of 3 gives
			// rows 1, 2 and 3, while a count of 0 leaves the cleared list empty.
			for (int i = first; i <= count; i = i + 1) {
				// Fills strSubject for message i, which the next lines read. Swapping the order
				// would show the previous message's subject.
				objPop.getMailHeader(i);
				ListViewItem item = listMail.Items.Add(StringType.FromInteger(i));
				item.SubItems.Add(objPop.strSubject);
			}
			
		}

	}
}
