/*
 * A designer component that keeps a list of connected objects and broadcasts notifications to
 * those that are ConnectableComponent instances. Connections are added without duplicates and
 * removed through the IConnectableObjects interface. GetNotify is the method to override for
 * reacting to a message.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    [DesignTimeVisible(false)]
    public abstract class ConnectableComponent : Component, IConnectableObjects
    {
        private List<Object> _connectedComponents = new List<object>();
        protected ObjectConnectionAcceptType _connectionAcceptType;
        protected readonly IContainer components;

        protected ConnectableComponent()
        {
        }

        ObjectConnectionAcceptType IConnectableObjects.ConnectionAcceptType
        {
            get { return _connectionAcceptType; }
            set { _connectionAcceptType = value; }
        }

        private List<Object> ConnectedComponents
        {
            get { return _connectedComponents; }
            set { _connectedComponents = value; }
        }

        void IConnectableObjects.AddObject(object anObject)
        {
            // The duplicate check uses Equals through IndexOf, so adding the same object twice
            // keeps a single entry.
            if (ConnectedComponents.IndexOf(anObject) == -1)
            {
                ConnectedComponents.Add(anObject);
            }
        }

        void IConnectableObjects.RemoveObject(object anObject)
        {
                ConnectedComponents.Remove(anObject);
        }

        /// <summary>
        /// Returns the live list, not a copy; changes made by the caller alter the connections.
        /// </summary>
        List<object> IConnectableObjects.GetConnectedObjects()
        {
            return ConnectedComponents;
        }


        public void Notify(Object sender, String message, Object values)
        {
            // Objects that are not ConnectableComponent are skipped. Connecting or disconnecting
            // from inside a GetNotify handler changes the list during the foreach and throws
            // InvalidOperationException.
            foreach (Object obj in ConnectedComponents)
            {
                var connectableComponent = obj as ConnectableComponent;
                if (connectableComponent != null)
                    connectableComponent.GetNotify(sender, message, values);
            }
        }

        public virtual void GetNotify(Object sender, String message, Object values)
        {

        }


        void IDisposable.Dispose()
        {
            Dispose();
        }

        public virtual void Dispose()
        {
            base.Dispose();
            Dispose(true);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


    }
}
