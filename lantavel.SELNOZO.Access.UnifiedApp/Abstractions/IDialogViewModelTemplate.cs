using System.Windows.Input;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// View model of a dialog shown by DialogView: the commands of its two buttons.
    /// </summary>
    public interface IDialogViewModelTemplate
    {
        ICommand PositiveButtonCommand { get; }
        ICommand NegativeButtonCommand { get; }
    }
}
