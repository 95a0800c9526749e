// Stand-in for Pocket Outlook, the device's contacts application, as the device program reaches it
// through the PocketOutlook library: Application, Folder, ItemCollection and Contact, with only the
// members the device program uses. The contacts are kept in one plain text file in the current
// folder (ContactsFile), read at Logon and rewritten whenever a contact is saved or deleted: one
// "[Contact]" block per contact, one "Property: value" line per property that has a value. A
// backslash, carriage return or line feed in a value is written as \\, \r or \n.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace PocketOutlook
{
	/// <summary>The contacts application; Logon reads the contacts file.</summary>
	public class Application
	{
		public const string ContactsFile = "PocketOutlook.Contacts.txt";

		// The contacts in the store, kept in FileAs order (ignoring case) as the device's Contacts list shows them.
		internal readonly List<Contact> contacts = new List<Contact>();
		private Folder contactsFolder;

		public void Logon()
		{
			contacts.Clear();
			if (File.Exists(ContactsFile))
			{
				List<Contact> read = new List<Contact>();
				foreach (string line in File.ReadAllLines(ContactsFile, Encoding.UTF8))
				{
					int colon = line.IndexOf(": ");
					if (line == "[Contact]")
					{
						read.Add(new Contact(this));
					}
					else if (read.Count > 0 && colon > 0)
					{
						read[read.Count - 1].fields[line.Substring(0, colon)] = Unescape(line.Substring(colon + 2));
					}
				}
				read.ForEach(Insert);
			}
			contactsFolder = new Folder(new ItemCollection(this, null));
		}

		public void Logoff()
		{
			contactsFolder = null;
		}

		/// <summary>Only the Contacts folder (10) is kept; it is there once logged on.</summary>
		public Folder GetDefaultFolder(int folder)
		{
			if (folder != 10 || contactsFolder == null)
			{
				throw new InvalidOperationException("No such folder: " + folder);
			}
			return contactsFolder;
		}

		internal static int Order(Contact a, Contact b)
		{
			return StringComparer.OrdinalIgnoreCase.Compare(a.FileAs, b.FileAs);
		}

		// Places the contact after every contact whose FileAs sorts before or equal to its own.
		internal void Insert(Contact contact)
		{
			int index = contacts.Count;
			while (index > 0 && Order(contacts[index - 1], contact) > 0)
			{
				index--;
			}
			contacts.Insert(index, contact);
		}

		internal void Write()
		{
			StringBuilder text = new StringBuilder();
			foreach (Contact contact in contacts)
			{
				text.Append("[Contact]\n");
				foreach (string name in Contact.Properties)
				{
					if (contact.Get(name).Length > 0)
					{
						text.Append(name + ": " + Escape(contact.Get(name)) + "\n");
					}
				}
				text.Append("\n");
			}
			File.WriteAllText(ContactsFile, text.ToString(), new UTF8Encoding(false));
		}

		private static string Escape(string value)
		{
			return value.Replace("\\", "\\\\").Replace("\r", "\\r").Replace("\n", "\\n");
		}

		private static string Unescape(string value)
		{
			return Regex.Replace(value, @"\\(.)", delegate(Match m)
			{
				return m.Groups[1].Value == "r" ? "\r" : m.Groups[1].Value == "n" ? "\n" : m.Groups[1].Value;
			});
		}
	}

	public class Folder
	{
		private readonly ItemCollection items;

		internal Folder(ItemCollection items)
		{
			this.items = items;
		}

		public ItemCollection Items
		{
			get { return items; }
		}
	}

	/// <summary>
	/// The contacts of a folder that match a query, as the store holds them now, in FileAs order.
	/// Item counts from 1.
	/// </summary>
	public class ItemCollection
	{
		private readonly Application application;
		// Property name and value pairs a contact must all match; null matches every contact.
		private readonly List<KeyValuePair<string, string>> conditions;

		internal ItemCollection(Application application, List<KeyValuePair<string, string>> conditions)
		{
			this.application = application;
			this.conditions = conditions;
		}

		/// <summary>
		/// Understands queries of the form [Property] = "value", joined by AND, such as
		/// [Categories] = "GAL" AND [FileAs] = "name".
		/// </summary>
		public ItemCollection Restrict(string query)
		{
			List<KeyValuePair<string, string>> terms = new List<KeyValuePair<string, string>>();
			foreach (string term in Regex.Split(query, "(?<=\") AND (?=\\[)"))
			{
				Match match = Regex.Match(term, "^\\[(\\w+)\\] = \"(.*)\"$");
				if (!match.Success || Array.IndexOf(Contact.Properties, match.Groups[1].Value) < 0)
				{
					throw new ArgumentException("Query not understood: " + query);
				}
				terms.Add(new KeyValuePair<string, string>(match.Groups[1].Value, match.Groups[2].Value));
			}
			if (conditions != null)
			{
				terms.AddRange(conditions);
			}
			return new ItemCollection(application, terms);
		}

		public int Count
		{
			get { return Matches().Count; }
		}

		public Contact Item(int index)
		{
			return Matches()[index - 1];
		}

		/// <summary>A new contact of this folder; it joins the store when it is saved.</summary>
		public Contact Add()
		{
			return new Contact(application);
		}

		private List<Contact> Matches()
		{
			return application.contacts.FindAll(delegate(Contact contact)
			{
				if (conditions != null)
				{
					foreach (KeyValuePair<string, string> condition in conditions)
					{
						if (contact.Get(condition.Key) != condition.Value)
						{
							return false;
						}
					}
				}
				return true;
			});
		}
	}

	public class Contact
	{
		internal static readonly string[] Properties = {
			"FileAs", "FirstName", "LastName", "JobTitle", "CompanyName", "Department", "OfficeLocation",
			"AssistantName", "BusinessAddressStreet", "BusinessAddressCity", "BusinessAddressState",
			"BusinessAddressPostalCode", "BusinessAddressCountry", "BusinessTelephoneNumber",
			"Business2TelephoneNumber", "BusinessFaxNumber", "HomeTelephoneNumber", "Home2TelephoneNumber",
			"MobileTelephoneNumber", "PagerNumber", "Email1Address", "Categories", "Body" };

		private readonly Application application;
		internal readonly Dictionary<string, string> fields = new Dictionary<string, string>();

		internal Contact(Application application)
		{
			this.application = application;
		}

		internal string Get(string name)
		{
			string value;
			return fields.TryGetValue(name, out value) ? value : "";
		}

		private void Set(string name, string value)
		{
			fields[name] = value ?? "";
		}

		public string FileAs { get { return Get("FileAs"); } set { Set("FileAs", value); } }
		public string FirstName { get { return Get("FirstName"); } set { Set("FirstName", value); } }
		public string LastName { get { return Get("LastName"); } set { Set("LastName", value); } }
		public string JobTitle { get { return Get("JobTitle"); } set { Set("JobTitle", value); } }
		public string CompanyName { get { return Get("CompanyName"); } set { Set("CompanyName", value); } }
		public string Department { get { return Get("Department"); } set { Set("Department", value); } }
		public string OfficeLocation { get { return Get("OfficeLocation"); } set { Set("OfficeLocation", value); } }
		public string AssistantName { get { return Get("AssistantName"); } set { Set("AssistantName", value); } }
		public string BusinessAddressStreet { get { return Get("BusinessAddressStreet"); } set { Set("BusinessAddressStreet", value); } }
		public string BusinessAddressCity { get { return Get("BusinessAddressCity"); } set { Set("BusinessAddressCity", value); } }
		public string BusinessAddressState { get { return Get("BusinessAddressState"); } set { Set("BusinessAddressState", value); } }
		public string BusinessAddressPostalCode { get { return Get("BusinessAddressPostalCode"); } set { Set("BusinessAddressPostalCode", value); } }
		public string BusinessAddressCountry { get { return Get("BusinessAddressCountry"); } set { Set("BusinessAddressCountry", value); } }
		public string BusinessTelephoneNumber { get { return Get("BusinessTelephoneNumber"); } set { Set("BusinessTelephoneNumber", value); } }
		public string Business2TelephoneNumber { get { return Get("Business2TelephoneNumber"); } set { Set("Business2TelephoneNumber", value); } }
		public string BusinessFaxNumber { get { return Get("BusinessFaxNumber"); } set { Set("BusinessFaxNumber", value); } }
		public string HomeTelephoneNumber { get { return Get("HomeTelephoneNumber"); } set { Set("HomeTelephoneNumber", value); } }
		public string Home2TelephoneNumber { get { return Get("Home2TelephoneNumber"); } set { Set("Home2TelephoneNumber", value); } }
		public string MobileTelephoneNumber { get { return Get("MobileTelephoneNumber"); } set { Set("MobileTelephoneNumber", value); } }
		public string PagerNumber { get { return Get("PagerNumber"); } set { Set("PagerNumber", value); } }
		public string Email1Address { get { return Get("Email1Address"); } set { Set("Email1Address", value); } }
		public string Categories { get { return Get("Categories"); } set { Set("Categories", value); } }
		public string Body { get { return Get("Body"); } set { Set("Body", value); } }

		/// <summary>Stores the contact (a new one joins the store) and rewrites the contacts file.</summary>
		public void Save()
		{
			application.contacts.Remove(this);
			application.Insert(this);
			application.Write();
		}

		/// <summary>Removes the contact from the store and rewrites the contacts file.</summary>
		public void Delete()
		{
			application.contacts.Remove(this);
			application.Write();
		}
	}
}
