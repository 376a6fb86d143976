// Stand-in for Outlook's object model (there is no Outlook or COM here): the members that 002's
// helpers call. Outlook's state is the folder /tmp/outlook that the stand-in's command (outlook)
// writes: the file "version" while Outlook runs, and one file per mail in Inbox/, all unread.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;

namespace Outlook
{
	public enum OlDefaultFolders { olFolderInbox = 6 }

	public enum OlImportance { olImportanceLow = 0, olImportanceNormal = 1, olImportanceHigh = 2 }

	public delegate void ApplicationEvents_NewMailEventHandler();

	public delegate void ApplicationEvents_QuitEventHandler();

	[ProgId("Outlook.Application")]
	public class Application
	{
		internal const string State = "/tmp/outlook";
		Timer watch;
		HashSet<string> seen;
		ApplicationEvents_NewMailEventHandler newMail;
		ApplicationEvents_QuitEventHandler quit;

		public string Version { get { return File.ReadAllText(Path.Combine(State, "version")).Trim(); } }

		public NameSpace GetNamespace(string type) { return new NameSpace(); }

		public event ApplicationEvents_NewMailEventHandler NewMail { add { newMail += value; Watch(); } remove { newMail -= value; Watch(); } }

		public event ApplicationEvents_QuitEventHandler Quit { add { quit += value; Watch(); } remove { quit -= value; Watch(); } }

		// While a handler is attached, a mail that arrives raises NewMail and quitting raises Quit.
		void Watch()
		{
			lock (this)
			{
				if (newMail == null && quit == null && watch != null)
				{
					watch.Dispose();
					watch = null;
				}
				else if (watch == null && (newMail != null || quit != null))
				{
					seen = new HashSet<string>(Mails());
					watch = new Timer(Tick, null, 200, 200);
				}
			}
		}

		void Tick(object state)
		{
			if (!File.Exists(Path.Combine(State, "version")))
			{
				lock (this)
				{
					if (watch == null)
						return;
					watch.Dispose();
					watch = null;
				}
				if (quit != null)
					quit();
				return;
			}
			// Ticks overlap while a handler waits (a message box), so only one at a time takes new mail.
			List<string> arrived;
			lock (seen)
				arrived = Mails().Where(seen.Add).ToList();
			foreach (var mail in arrived)
				if (newMail != null)
					newMail();
		}

		internal static string[] Mails()
		{
			var inbox = Path.Combine(State, "Inbox");
			return Directory.Exists(inbox) ? Directory.GetFiles(inbox, "*.mail") : new string[0];
		}
	}

	public class NameSpace
	{
		public MAPIFolder GetDefaultFolder(OlDefaultFolders folder) { return new MAPIFolder(); }
	}

	public class MAPIFolder
	{
		public Items Items { get { return new Items(Application.Mails().Select(file => new MailItem(file))); } }
	}

	public class Items
	{
		List<MailItem> items;

		internal Items(IEnumerable<MailItem> items) { this.items = items.ToList(); }

		public int Count { get { return items.Count; } }

		public object Item(object index) { return items[Convert.ToInt32(index) - 1]; }

		// The items whose property matches a filter of the form "[Property]=Value".
		public Items Restrict(string filter)
		{
			var parts = filter.Split('=');
			var property = typeof(MailItem).GetProperty(parts[0].Trim().Trim('[', ']'));
			return new Items(items.Where(item => string.Equals(Convert.ToString(property.GetValue(item, null)), parts[1].Trim(), StringComparison.OrdinalIgnoreCase)));
		}

		public void Sort(string property, object descending)
		{
			var key = typeof(MailItem).GetProperty(property);
			items = (true.Equals(descending) ? items.OrderByDescending(item => key.GetValue(item, null)) : items.OrderBy(item => key.GetValue(item, null))).ToList();
		}
	}

	// A mail file holds the sender, the subject and the importance word, a line each; its name is
	// the time it was received, in nanoseconds since 1970.
	public class MailItem
	{
		internal MailItem(string file)
		{
			var lines = File.ReadAllLines(file);
			SenderName = lines[0];
			Subject = lines[1];
			Importance = lines[2] == "high" ? OlImportance.olImportanceHigh : lines[2] == "low" ? OlImportance.olImportanceLow : OlImportance.olImportanceNormal;
			ReceivedTime = new DateTime(1970, 1, 1).AddTicks(long.Parse(Path.GetFileNameWithoutExtension(file)) / 100);
			UnRead = true;
		}

		public string SenderName { get; private set; }
		public string Subject { get; private set; }
		public OlImportance Importance { get; private set; }
		public DateTime ReceivedTime { get; private set; }
		public bool UnRead { get; private set; }
	}
}
