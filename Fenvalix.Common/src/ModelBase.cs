/*
 * A base class for property change notices. Derived setters call SetValue, which stores a new
 * value and raises a change for each name given. OnPropertyChanged also takes a lambda such as ()
 * => Caption and raises the name of that member.
 */
using System;
using System.ComponentModel;
using System.Linq.Expressions;

namespace Fenvalix.Common;

public abstract class ModelBase : INotifyPropertyChanged
{
    public event PropertyChangedEventHandler PropertyChanged;

    protected void OnPropertyChanged<T>(Expression<Func<T>> action)
    {
        var propertyName = GetPropertyName(action);
        OnPropertyChanged(propertyName);
    }

    protected void OnPropertyChanged(string propertyName)
    {
        // Reads the event into a local once, so a handler removed between the null check and the
        // call does not lead to a call on null.
        PropertyChangedEventHandler handler = this.PropertyChanged;
        if (handler != null)
            handler(this, new PropertyChangedEventArgs(propertyName));
    }

    protected virtual bool SetValue<T>(ref T target, T value, params string[] changedProperties)
    {
        // Uses object.Equals, so value types are boxed and compared by value; an equal value
        // returns false and raises nothing.
        if (object.Equals(target, value))
            return false;

        target = value;

        // With no names passed, the value is still stored but no event is raised.
        foreach (string propertyName in changedProperties)
            OnPropertyChanged(propertyName);        

        return true;
    }

    static string GetPropertyName<T>(Expression<Func<T>> action)
    {
        // The cast expects a body that is a member access; a lambda such as () => GetName() throws
        // InvalidCastException here.
        var expression = (MemberExpression)action.Body;
        return expression.Member.Name;
    }
}
