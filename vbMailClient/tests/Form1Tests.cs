using Xunit;

namespace vbMailClient.Tests
{
	/// <summary>
	/// Types into Form1 and clicks its buttons as a user does, against the sample POP3 server
	/// that scripts/pop3-server starts (user mario, three messages). Needs an X display.
	/// </summary>
	public class Form1Tests
	{
		private static Form1 Connetti(string server, string password)
		{
			Form1 form = new Form1();
			// PerformClick does nothing on a form that is not shown.
			form.Show();
			form.txtServer.Text = server;
			form.txtUserName.Text = "mario";
			form.txtPassword.Text = password;
			form.Button1.PerformClick();
			return form;
		}

		[Fact]
		public void ConnettiListsEachMessageWithItsSubject()
		{
			using (Form1 form = Connetti("127.0.0.1", "segreto"))
			{
				Assert.Equal("UTENTE CONNESSO\r\nLogin effettuato con successo\r\n", form.txtMessages.Text);
				Assert.Equal(3, form.listMail.Items.Count);
				Assert.Equal("3", form.listMail.Items[2].Text);
				Assert.Equal("<b>Offerta</b> speciale", form.listMail.Items[2].SubItems[1].Text);
			}
		}

		[Fact]
		public void ConnettiWithAWrongPasswordListsNothing()
		{
			using (Form1 form = Connetti("127.0.0.1", "sbagliata"))
			{
				Assert.Equal("UTENTE CONNESSO\r\nERRORE NEL LOGIN\r\n", form.txtMessages.Text);
				Assert.Empty(form.listMail.Items);
			}
		}

		[Fact]
		public void ConnettiWithNoServerSaysNotConnected()
		{
			using (Form1 form = Connetti("", "segreto"))
				Assert.Equal("UTENTE NON CONNESSO\r\n", form.txtMessages.Text);
		}

		[Fact]
		public void DisconettiThenConnettiAgainListsEachMessageOnce()
		{
			using (Form1 form = Connetti("127.0.0.1", "segreto"))
			{
				form.Button2.PerformClick();
				Assert.EndsWith("UTENTE DISCONNESSO\r\n", form.txtMessages.Text);
				form.Button1.PerformClick();
				Assert.EndsWith("UTENTE DISCONNESSO\r\nUTENTE CONNESSO\r\nLogin effettuato con successo\r\n", form.txtMessages.Text);
				Assert.Equal(3, form.listMail.Items.Count);
			}
		}
	}
}
