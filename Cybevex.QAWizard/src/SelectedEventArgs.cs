/*
 * Event arguments carrying one selection flag, set at construction and read-only afterwards.
 */
using System;

namespace Cybevex.QAWizard
{
	public class SelectedEventArgs : EventArgs
	{
		private bool m_Selected;

		public SelectedEventArgs(bool selected)
		{
			m_Selected = selected;
		}

		public bool Selected
		{
			get { return m_Selected; }
		}
	}
}
