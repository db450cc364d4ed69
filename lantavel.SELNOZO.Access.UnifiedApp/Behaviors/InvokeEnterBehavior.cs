/*
 * Gives a view a bindable flag that can be bound in both directions; when the flag changes to
 * true, the change callback takes focus away from the attached view, which it casts to an Entry,
 * and swallows any exception, including the cast failure on a view that is not an Entry.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Behaviors
{
    public class InvokeEnterBehavior : BehaviorBase<View>
    {
        /// <summary>
        /// The change callback runs only when the value actually changes, so the flag has to go
        /// back to false before a second true can unfocus again.
        /// </summary>
        public static readonly BindableProperty ShouldInvokeProperty = BindableProperty.Create(nameof(ShouldInvoke), typeof(bool), typeof(InvokeEnterBehavior), false, BindingMode.TwoWay, null, OnShouldInvokeChanged);

        public bool ShouldInvoke
        {
            get => (bool)GetValue(ShouldInvokeProperty);
            set => SetValue(ShouldInvokeProperty, value);
        }


        private static void OnShouldInvokeChanged(BindableObject bindable, object oldValue, object newValue)
        {
            try
            {
                if (((bool)newValue))
                {
                    ((Entry)((InvokeEnterBehavior)bindable).AssociatedObject).Unfocus();
                }
            }
            catch
            {
             
            }
            
        }

    }
}
