// Stands in for DevExpress.Mvvm (not served here): a working messenger, property storage with change notification, and commands.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows.Input;

namespace DevExpress.Mvvm
{
    public interface IMessenger
    {
        void Register<TMessage>(object recipient, object token, bool receiveInheritedMessages, Action<TMessage> action);
        void Send<TMessage>(TMessage message, Type messageTargetType, object token);
        void Unregister(object recipient);
        void Unregister<TMessage>(object recipient, object token, Action<TMessage> action);
        void Register<TMessage>(object recipient, Action<TMessage> action);
        void Send<TMessage>(TMessage message);
        void Unregister<TMessage>(object recipient, Action<TMessage> action);
    }

    public enum SplashScreenState { Closed, Showing, Shown, Closing, Active, ActivePipelining }

    public class Messenger : IMessenger
    {
        public static IMessenger Default { get; set; } = new Messenger();

        class Entry { public object Recipient, Token; public Type Type; public bool Inherited; public Delegate Action; }
        /// <summary>
        /// Entries hold strong references to recipients and actions, so a recipient stays alive
        /// until it is unregistered, unlike the DevExpress Messenger, which holds weak references.
        /// </summary>
        readonly List<Entry> entries = new List<Entry>();

        public void Register<TMessage>(object recipient, object token, bool receiveInheritedMessages, Action<TMessage> action)
        {
            lock (entries) entries.Add(new Entry { Recipient = recipient, Token = token, Type = typeof(TMessage), Inherited = receiveInheritedMessages, Action = action });
        }

        public void Send<TMessage>(TMessage message, Type messageTargetType, object token)
        {
            Entry[] found;
            lock (entries)
                found = entries.Where(e => Equals(e.Token, token) && (e.Type == typeof(TMessage) || e.Inherited && e.Type.IsAssignableFrom(typeof(TMessage)))
                    && (messageTargetType == null || e.Recipient != null && messageTargetType.IsInstanceOfType(e.Recipient))).ToArray();
            foreach (var e in found)
            {
                bool live;
                lock (entries) live = entries.Contains(e);
                if (live) e.Action.DynamicInvoke(message);
            }
        }

        public void Register<TMessage>(object recipient, Action<TMessage> action) => Register(recipient, null, false, action);
        public void Send<TMessage>(TMessage message) => Send(message, null, null);
        public void Unregister<TMessage>(object recipient, Action<TMessage> action) => Unregister(recipient, null, action);

        public void Unregister(object recipient)
        {
            lock (entries) entries.RemoveAll(e => e.Recipient == recipient);
        }

        public void Unregister<TMessage>(object recipient, object token, Action<TMessage> action)
        {
            lock (entries) entries.RemoveAll(e => e.Recipient == recipient && e.Type == typeof(TMessage) && (token == null || Equals(e.Token, token)) && (action == null || Equals(e.Action, action)));
        }
    }

    public static class MessengerExtensions
    {
        public static void Register<TMessage>(this IMessenger messenger, object recipient, Action<TMessage> action) => messenger.Register(recipient, null, false, action);
        public static void Register<TMessage>(this IMessenger messenger, object recipient, bool receiveInheritedMessages, Action<TMessage> action) => messenger.Register(recipient, null, receiveInheritedMessages, action);
        public static void Register<TMessage>(this IMessenger messenger, object recipient, object token, Action<TMessage> action) => messenger.Register(recipient, token, false, action);
        public static void Send<TMessage>(this IMessenger messenger, TMessage message) => messenger.Send(message, null, null);
        public static void Send<TMessage>(this IMessenger messenger, TMessage message, object token) => messenger.Send(message, null, token);
        public static void Unregister<TMessage>(this IMessenger messenger, object recipient) => messenger.Unregister<TMessage>(recipient, null, null);
        public static void Unregister<TMessage>(this IMessenger messenger, object recipient, Action<TMessage> action) => messenger.Unregister(recipient, null, action);
        public static void Unregister<TMessage>(this IMessenger messenger, object recipient, object token) => messenger.Unregister<TMessage>(recipient, token, null);
    }

    public abstract class BindableBase : INotifyPropertyChanged
    {
        readonly Dictionary<string, object> values = new Dictionary<string, object>();
        public event PropertyChangedEventHandler PropertyChanged;

        public static string GetPropertyName<T>(Expression<Func<T>> expression) => ((MemberExpression)expression.Body).Member.Name;

        protected T GetValue<T>([CallerMemberName] string propertyName = null) => values.TryGetValue(propertyName, out var v) ? (T)v : default(T);
        protected bool SetValue<T>(T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(GetValue<T>(propertyName), value)) return false;
            values[propertyName] = value;
            RaisePropertyChanged(propertyName);
            return true;
        }
        protected bool SetValue<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(storage, value)) return false;
            storage = value;
            RaisePropertyChanged(propertyName);
            return true;
        }
        protected bool SetValue<T>(ref T storage, T value, Expression<Func<T>> expression) => SetValue(ref storage, value, GetPropertyName(expression));
        protected T GetProperty<T>(Expression<Func<T>> expression) => GetValue<T>(GetPropertyName(expression));
        protected bool SetProperty<T>(Expression<Func<T>> expression, T value) => SetValue(value, GetPropertyName(expression));

        protected void RaisePropertyChanged([CallerMemberName] string propertyName = null) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        protected void RaisePropertyChanged<T>(Expression<Func<T>> expression) => RaisePropertyChanged(GetPropertyName(expression));
        protected void RaisePropertiesChanged(params string[] propertyNames) { foreach (var n in propertyNames) RaisePropertyChanged(n); }
    }

    public abstract class ViewModelBase : BindableBase
    {
        /// <summary>
        /// Always false in this stub, while DevExpress reports true when the view model runs inside
        /// a designer.
        /// </summary>
        public static bool IsInDesignMode => false;
        /// <summary>
        /// Always null here, while DevExpress looks up the requested service among the services
        /// registered for the view model.
        /// </summary>
        protected T GetService<T>() where T : class => null;
    }

    public interface ICommand<T> : ICommand
    {
        bool CanExecute(T parameter);
        void Execute(T parameter);
    }

    public struct TimeSpanRange
    {
        public TimeSpanRange(TimeSpan start, TimeSpan end) { Start = start; End = end; }
        public TimeSpan Start { get; }
        public TimeSpan End { get; }
    }

    public struct DateTimeRange
    {
        public DateTimeRange(DateTime start, DateTime end) { Start = start; End = end; }
        public DateTime Start { get; }
        public DateTime End { get; }
    }

    public class DelegateCommand<T> : ICommand<T>
    {
        readonly Action<T> execute;
        readonly Func<T, bool> canExecute;
        /// <summary>
        /// useCommandManager is ignored. CanExecuteChanged is raised only by
        /// RaiseCanExecuteChanged, while DevExpress can also hook it to the WPF CommandManager's
        /// requery event so that it fires on its own.
        /// </summary>
        public DelegateCommand(Action<T> executeMethod, Func<T, bool> canExecuteMethod = null, bool? useCommandManager = null) { execute = executeMethod; canExecute = canExecuteMethod; }
        public event EventHandler CanExecuteChanged;
        static T Convert(object p) => p == null ? default(T) : p is T t ? t : (T)System.Convert.ChangeType(p, Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T));
        public bool CanExecute(T parameter) => canExecute == null || canExecute(parameter);
        public void Execute(T parameter) { if (CanExecute(parameter)) execute?.Invoke(parameter); }
        bool ICommand.CanExecute(object parameter) => CanExecute(Convert(parameter));
        void ICommand.Execute(object parameter) => Execute(Convert(parameter));
        public void RaiseCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);
    }

    public class DelegateCommand : DelegateCommand<object>
    {
        public DelegateCommand(Action executeMethod, Func<bool> canExecuteMethod = null, bool? useCommandManager = null)
            : base(_ => executeMethod(), canExecuteMethod == null ? (Func<object, bool>)null : _ => canExecuteMethod(), useCommandManager) { }
        public bool CanExecute() => CanExecute(null);
        public void Execute() => Execute(null);
    }

    public class DXSplashScreenViewModel : BindableBase
    {
        public string Title { get => GetValue<string>(); set => SetValue(value); }
        public string Subtitle { get => GetValue<string>(); set => SetValue(value); }
        public string Copyright { get => GetValue<string>(); set => SetValue(value); }
        public bool IsIndeterminate { get => GetValue<bool>(); set => SetValue(value); }
        public double Progress { get => GetValue<double>(); set => SetValue(value); }
        public string Status { get => GetValue<string>(); set => SetValue(value); }
    }

    public interface IFolderBrowserDialogService
    {
        string StartPath { get; set; }
        string ResultPath { get; }
        bool ShowDialog();
    }
}

namespace DevExpress.Mvvm.Gantt
{
    public class GanttTask : BindableBase
    {
        public object Id { get => GetValue<object>(); set => SetValue(value); }
        public object ParentId { get => GetValue<object>(); set => SetValue(value); }
        public string Name { get => GetValue<string>(); set => SetValue(value); }
        public DateTime? StartDate { get => GetValue<DateTime?>(); set => SetValue(value); }
        public DateTime? FinishDate { get => GetValue<DateTime?>(); set => SetValue(value); }
        public DateTime? BaselineStartDate { get => GetValue<DateTime?>(); set => SetValue(value); }
        public DateTime? BaselineFinishDate { get => GetValue<DateTime?>(); set => SetValue(value); }
        public System.Collections.ObjectModel.ObservableCollection<GanttResourceLink> ResourceLinks { get; } = new System.Collections.ObjectModel.ObservableCollection<GanttResourceLink>();
    }

    public class GanttResource : BindableBase
    {
        public object Id { get => GetValue<object>(); set => SetValue(value); }
        public string Name { get => GetValue<string>(); set => SetValue(value); }
    }

    public class GanttResourceLink : BindableBase
    {
        public object ResourceId { get => GetValue<object>(); set => SetValue(value); }
        public double AllocationPercentage { get => GetValue<double>(); set => SetValue(value); }
    }
}

namespace DevExpress.Mvvm.Xpf
{
    public class RowFilterArgs
    {
        public object Item { get; set; }
        public bool? Visible { get; set; }
    }

    public class NodeFilterArgs : RowFilterArgs
    {
        public object[] Path { get; set; } = new object[0];
    }

    public class RowCellValidationArgs
    {
        public object Item { get; set; }
        public string FieldName { get; set; }
        public object NewValue { get; set; }
    }
}

namespace DevExpress.Mvvm.Native
{
    public static class MayBe
    {
        public static void Do<T>(this T obj, Action<T> action) where T : class { if (obj != null) action(obj); }
    }
}
