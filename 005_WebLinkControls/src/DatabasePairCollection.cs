/*
 * Holds repository and server name pairs and a typed list of them. DatabasePair compares by value
 * on both names. DatabasePairCollection wraps CollectionBase, so Contains, IndexOf and Remove find
 * items through that Equals. OnValidate rejects anything that is not exactly a DatabasePair on
 * add, insert, set and remove.
 */
using System;
using System.Collections;

namespace WebLinkControls
{
	using System.ComponentModel;

	public sealed class DatabasePair
	{
		private string m_RepoName;
		private string m_ServerName;

		public DatabasePair()
		{
			this.m_RepoName = "";
			this.m_ServerName = "";
		}

		/// <summary>
		/// Stores the arguments as given, so either name can be null here; the parameterless
		/// constructor uses empty strings instead.
		/// </summary>
		public DatabasePair(string repository, string server)
		{
			this.m_RepoName = repository;
			this.m_ServerName = server;
		}

        [Category("Connection")]
		public string RepositoryName
		{
			get {return m_RepoName;}
			set {m_RepoName = value;}
		}

        [Category("Connection")]
		public string ServerName
		{
			get {return m_ServerName;}
			set {m_ServerName = value;}
		}

		public override bool Equals(object obj) 
		{
			// Check for null and compare run-time types.
			if (obj == null || this.GetType() != obj.GetType()) return false;
			DatabasePair p = (DatabasePair) obj;
			// Both names must match, using case-sensitive ordinal string comparison.
			return (this.ServerName == p.ServerName) && (this.RepositoryName == p.RepositoryName);
		}
		public override int GetHashCode()
		{
			// Both names must be non-null or this throws. Because the two hashes are multiplied,
			// swapping server and repository gives the same hash.
			return this.ServerName.GetHashCode() * this.RepositoryName.GetHashCode();
		}

	}

	public sealed class DatabasePairCollection: CollectionBase
	{
		public DatabasePair this[int index] 
		{
			get { return (DatabasePair) List[index]; }
			set { List[index] = value; }
		}
		public int  Add(DatabasePair value)
		{
			return List.Add(value);
		}

		public int IndexOf(DatabasePair value) 
		{
			return List.IndexOf(value);
		}
		public void Insert(int index, DatabasePair value) 
		{
			List.Insert(index, value);
		}

		public void Remove(DatabasePair value) 
		{
			List.Remove(value); 
		}

		public bool Contains(DatabasePair value) 
		{
			return List.Contains(value);
		}

		/// <summary>
		/// Replaces the base check, so a null value throws a NullReferenceException at GetType.
		/// </summary>
		protected override void OnValidate(Object value) 
		{
			if (value.GetType() != typeof(DatabasePair))
				throw new ArgumentException("value must be of type DatabasePair.", "value");
		}
	}

}
