/*
 * When the user completes the attached Entry, keyboard focus moves to another Entry. The target is
 * named by NextFocusElementName and looked up by name, starting at the entry's parent and walking
 * up the tree until some ancestor's name scope resolves it.
 */
using System;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Behaviors
{
  internal class EntryFocusBehavior : Behavior<Entry>
  {
    #region Properties

    public string NextFocusElementName { get; set; }

    #endregion Properties

    #region Methods

    #region Overrides

    protected override void OnAttachedTo(Entry bindable)
    {
      base.OnAttachedTo(bindable);
      bindable.Completed += Bindable_Completed;
    }

    protected override void OnDetachingFrom(Entry bindable)
    {
      bindable.Completed -= Bindable_Completed;
      base.OnDetachingFrom(bindable);
    }

    #endregion Overrides

    #region Event handler

    private void Bindable_Completed(object sender, EventArgs e)
    {
      if (string.IsNullOrEmpty(NextFocusElementName))
        return;
      Element element = ((Entry)sender).Parent;

      // The walk stops at the first ancestor that finds a match; if none does, focus stays where
      // it was.
      while (element != null)
      {
        var entry = element.FindByName<Entry>(NextFocusElementName);
        if (entry != null)
        {
          entry.Focus();
          break;
        }
        element = element.Parent;
      }
    }

    #endregion Event handler

    #endregion Methods
  }
}
