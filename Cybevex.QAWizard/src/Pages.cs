/*
 * Wraps an inner List<Page> behind IList<Page>, and most calls pass straight through to it. Add
 * and Insert are the exceptions: when this collection has a WizardFragment, they first give the
 * incoming page that same fragment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
namespace Cybevex.QAWizard
{	//pages collection from portable code				
	[Serializable]
	public class Pages : IList<Page> 
	{
		//this wizard fragment is a container for localisers and providers
		//its owned by the pages collection
		public WizardFragment WizardFragment 
		{
			get; 
			set;
		}
		
		#region IList<Page> Members
	 		
		public int IndexOf(Page item)
		{
			return m_Pages.IndexOf(item);
		}
		
		public void Insert(int index, Page item)
		{
			// With no fragment set, the page keeps whatever fragment it already had. Setting
			// WizardFragment later does not update pages already added.
			if (WizardFragment != null)
			{
				//inherit wizard fragment from our owner
				item.WizardFragment = WizardFragment;
			}
			m_Pages.Insert(index, item);
		}

		public void RemoveAt(int index)
		{
			m_Pages.RemoveAt(index);
		}
		
		public Page this[int index]
		{
			get { return m_Pages[index]; }
			// Unlike Add and Insert, this setter leaves the new page's WizardFragment unchanged.
			set { m_Pages[index] = value; }
		}

		#endregion

		#region ICollection<Page> Members

		public void Add(Page item)
		{	
			
			if (WizardFragment != null)
			{
				//inherit wizard fragment from our owner
				item.WizardFragment = WizardFragment;
			}
			m_Pages.Add(item);
		}

		public void Clear()
		{
			m_Pages.Clear();
		}

		public bool Contains(Page item)
		{
			return m_Pages.Contains(item);
		}

		public void CopyTo(Page[] array, int arrayIndex)
		{
			m_Pages.CopyTo(array, arrayIndex);
		}

		public int Count
		{
			get { return m_Pages.Count; }
		}

		public bool IsReadOnly
		{
			// This is false, because the inner list is a List<Page>.
			get { return m_Pages.IsReadOnly; }
		}

		/// <summary>
		/// Removes only the first equal page and returns false if none is found.
		/// </summary>
		public bool Remove(Page item)
		{
			return m_Pages.Remove(item);
		}

		#endregion

		#region IEnumerable<Page> Members

		public System.Collections.Generic.IEnumerator<Page> GetEnumerator()
		{
			return m_Pages.GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return m_Pages.GetEnumerator();
		}

		#endregion

		/// <summary>
		/// The list is created with the object and never reassigned, so no member checks it for
		/// null.
		/// </summary>
		private IList<Page> m_Pages = new List<Page>();
	}
}
