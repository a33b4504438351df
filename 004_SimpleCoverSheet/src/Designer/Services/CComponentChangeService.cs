/*
 * A stateless IComponentChangeService that only relays notifications. Each OnComponent method
 * raises the matching event, with this service as the sender and newly built event args, and does
 * nothing when no handler is attached. It checks no arguments and never decides on its own that a
 * change happened. Callers must call OnComponentChanging before they change a component and
 * OnComponentChanged after it.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace SimpleCoverSheet.Designer.Services
{
	/// <summary>
	/// Summary description for CComponentChangeService.
	/// </summary>
	public class CComponentChangeService : System.ComponentModel.Design.IComponentChangeService
	{
        public event System.ComponentModel.Design.ComponentEventHandler ComponentAdded;
        public event System.ComponentModel.Design.ComponentEventHandler ComponentAdding;
        public event System.ComponentModel.Design.ComponentChangedEventHandler ComponentChanged;
        public event System.ComponentModel.Design.ComponentChangingEventHandler ComponentChanging;
        public event System.ComponentModel.Design.ComponentEventHandler ComponentRemoved;
        public event System.ComponentModel.Design.ComponentEventHandler ComponentRemoving;
        public event System.ComponentModel.Design.ComponentRenameEventHandler ComponentRename;
        /// <summary>
        /// oldValue and newValue reach listeners exactly as the caller supplied them; nothing
        /// compares or copies them.
        /// </summary>
        public void OnComponentChanged(Object component, MemberDescriptor member, Object oldValue, Object newValue)
		{
			if (ComponentChanged != null)
				ComponentChanged(this, new ComponentChangedEventArgs( component, member, oldValue, newValue ));
		}

		public void OnComponentChanging(object component, MemberDescriptor member)
		{
			if (ComponentChanging != null)
				ComponentChanging(this, new ComponentChangingEventArgs( component, member ));
		}

		public void OnComponentAdded(IComponent component)
		{
			if (ComponentAdded != null)
				ComponentAdded(this, new ComponentEventArgs( component));
		}

		public void OnComponentAdding(IComponent component)
		{
			if (ComponentAdding != null)
				ComponentAdding( this, new ComponentEventArgs( component ));
		}

		public void OnComponentRemoved(IComponent component)
		{
			if (ComponentRemoved != null)
				ComponentRemoved(this, new ComponentEventArgs( component ));
		}


		public void OnComponentRemoving(IComponent component)
		{
			if (ComponentRemoving != null)
				ComponentRemoving(this, new ComponentEventArgs( component ));
		}


		/// <summary>
		/// The old and new names are passed on as given, even when they are equal or null.
		/// </summary>
		public void OnComponentRename(object component, string oldName, string newName)
		{
			if (ComponentRename != null)
				ComponentRename( this, new ComponentRenameEventArgs( component, oldName, newName));
		}
	}
}
