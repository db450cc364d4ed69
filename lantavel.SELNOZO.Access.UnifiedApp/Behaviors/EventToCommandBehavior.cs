/*
 * Connects a control's event to an ICommand by reflection. On attach it looks up the event named
 * by EventName on the control's runtime type, builds a delegate to OnEvent of that event's own
 * handler type, and adds it. Detaching, or changing EventName, removes it again. Only one handler
 * is tracked at a time, in _eventHandler.
 */
using System;
using System.Reflection;
using System.Windows.Input;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Behaviors
{
  /// <summary>
  /// Runs Command when the named event of the element fires. The command gets CommandParameter
  /// when one is set, else the event's arguments.
  /// </summary>
  public class EventToCommandBehavior : BehaviorBase<View>
  {
    public static readonly BindableProperty EventNameProperty = BindableProperty.Create(nameof(EventName), typeof(string), typeof(EventToCommandBehavior), null, propertyChanged: OnEventNameChanged);
    public static readonly BindableProperty CommandProperty = BindableProperty.Create(nameof(Command), typeof(ICommand), typeof(EventToCommandBehavior), null);
    public static readonly BindableProperty CommandParameterProperty = BindableProperty.Create(nameof(CommandParameter), typeof(object), typeof(EventToCommandBehavior), null);

    Delegate _eventHandler;

    public string EventName
    {
      get { return (string)GetValue(EventNameProperty); }
      set { SetValue(EventNameProperty, value); }
    }

    public ICommand Command
    {
      get { return (ICommand)GetValue(CommandProperty); }
      set { SetValue(CommandProperty, value); }
    }

    public object CommandParameter
    {
      get { return GetValue(CommandParameterProperty); }
      set { SetValue(CommandParameterProperty, value); }
    }

    protected override void OnAttachedTo(View bindable)
    {
      base.OnAttachedTo(bindable);
      // RegisterEvent returns early while AssociatedObject is null, so an EventName set before
      // attach is hooked here.
      RegisterEvent(EventName);
    }

    protected override void OnDetachingFrom(View bindable)
    {
      DeregisterEvent(EventName);
      base.OnDetachingFrom(bindable);
    }

    void RegisterEvent(string name)
    {
      if (string.IsNullOrWhiteSpace(name) || AssociatedObject == null)
        return;

      EventInfo eventInfo = AssociatedObject.GetType().GetRuntimeEvent(name);
      // A wrong or missing event name fails here, at attach time, with an ArgumentException rather
      // than later when the event would fire.
      if (eventInfo == null)
        throw new ArgumentException($"EventToCommandBehavior: Can't register the '{name}' event.");

      MethodInfo methodInfo = typeof(EventToCommandBehavior).GetTypeInfo().GetDeclaredMethod(nameof(OnEvent));
      // OnEvent takes (object, object), so delegate parameter variance lets CreateDelegate bind it
      // to handler types such as EventHandler<TextChangedEventArgs>. GetDeclaredMethod also finds
      // it although it is private.
      _eventHandler = methodInfo.CreateDelegate(eventInfo.EventHandlerType, this);
      eventInfo.AddEventHandler(AssociatedObject, _eventHandler);
    }

    void DeregisterEvent(string name)
    {
      if (string.IsNullOrWhiteSpace(name) || _eventHandler == null || AssociatedObject == null)
        return;

      EventInfo eventInfo = AssociatedObject.GetType().GetRuntimeEvent(name);
      eventInfo?.RemoveEventHandler(AssociatedObject, _eventHandler);
      // Clearing the field makes a second DeregisterEvent call return early at the null check.
      _eventHandler = null;
    }

    void OnEvent(object sender, object eventArgs)
    {
      if (Command == null)
        return;

      // Example: with no CommandParameter set, a TextChanged event passes its TextChangedEventArgs
      // to CanExecute and Execute.
      object parameter = CommandParameter ?? eventArgs;
      if (Command.CanExecute(parameter))
        Command.Execute(parameter);
    }

    static void OnEventNameChanged(BindableObject bindable, object oldValue, object newValue)
    {
      var behavior = (EventToCommandBehavior)bindable;
      if (behavior.AssociatedObject == null)
        return;

      behavior.DeregisterEvent((string)oldValue);
      // The old handler is removed under the old name before a handler is added for the new name.
      behavior.RegisterEvent((string)newValue);
    }
  }
}
