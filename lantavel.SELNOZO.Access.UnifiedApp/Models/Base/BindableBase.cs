/*
 * Base for bindable models: derived setters store a value, then call OnPropertyChanged to raise
 * PropertyChanged so bound views reread it.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Base
{
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    public abstract class BindableBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Omitting the argument lets the compiler pass the caller's member name.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        protected virtual void OnPropertyChanged(object sender)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("sender"));
        }
    }

 
}
