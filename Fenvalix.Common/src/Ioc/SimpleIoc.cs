/*
 * Resolves types to shared instances. One map links each requested type to the class to build. A
 * second map holds, for each requested type, the instances created so far, keyed by string. A null
 * or empty key becomes a per-container GUID string, so the unnamed instance lives in the same
 * dictionary as the named ones. A request checks the instance cache first; on a miss it builds the
 * class through its chosen public constructor and resolves each parameter by the same path. Both
 * maps are only touched under one instance lock, and the static Default container is created
 * lazily under a separate static lock.
 */
using CommonServiceLocator;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Fenvalix.Common.Ioc
{
    /// <summary>
    /// The program's container: services and view models are registered by type and created on
    /// first request, one instance per key (no key = the shared instance). Constructor parameters
    /// are resolved from the container; a class with more than one public constructor must mark one
    /// with PreferredConstructorAttribute. Serves as the CommonServiceLocator provider.
    /// </summary>
    public class SimpleIoc : IServiceLocator
    {
        /// <summary>
        /// Guards only the lazy creation of Default, not the registries.
        /// </summary>
        private static readonly object _instanceLock = new object();
        private static SimpleIoc _default;
        /// <summary>
        /// Key of the unnamed instance; every null or empty key is turned into it, so no
        /// caller-chosen key is needed for the shared instance.
        /// </summary>
        private readonly string _defaultKey = Guid.NewGuid().ToString();
        private readonly object _syncLock = new object();
        /// <summary>
        /// Requested type to the class to construct; a type has at most one class.
        /// </summary>
        private readonly Dictionary<Type, Type> _interfaceToClassMap = new Dictionary<Type, Type>();
        /// <summary>
        /// Requested type to its created instances by key; an entry appears only once something has
        /// been created for that type.
        /// </summary>
        private readonly Dictionary<Type, Dictionary<string, object>> _instancesRegistry = new Dictionary<Type, Dictionary<string, object>>();

        public static SimpleIoc Default
        {
            get
            {
                lock (_instanceLock)
                {
                    // The lock makes concurrent first calls share one container.
                    return _default ?? (_default = new SimpleIoc());
                }
            }
        }

        /// <summary>
        /// Registering the same pair again does nothing; another class for a type already
        /// registered throws.
        /// </summary>
        public void Register<TInterface, TClass>()
            where TInterface : class
            where TClass : class, TInterface
        {
            DoRegister(typeof(TInterface), typeof(TClass));
        }

        public void Register<TClass>() where TClass : class
        {
            // An interface alone has no class to construct, so it is refused here rather than
            // failing later in MakeInstance.
            if (typeof(TClass).IsInterface)
                throw new ArgumentException("An interface cannot be registered alone.");
            DoRegister(typeof(TClass), typeof(TClass));
        }

        private void DoRegister(Type serviceType, Type classType)
        {
            lock (_syncLock)
            {
                Type registered;
                // Registering the same class again just rewrites the same value; instances already
                // created are kept either way.
                if (_interfaceToClassMap.TryGetValue(serviceType, out registered) && registered != classType)
                    throw new InvalidOperationException("There is already a class registered for " + serviceType.FullName);
                _interfaceToClassMap[serviceType] = classType;
            }
        }

        /// <summary>
        /// Removes the registration of TClass and every instance created for it.
        /// </summary>
        public void Unregister<TClass>() where TClass : class
        {
            lock (_syncLock)
            {
                // Both maps are keyed by the requested type, so a class registered under an
                // interface is removed only through that interface type.
                _interfaceToClassMap.Remove(typeof(TClass));
                _instancesRegistry.Remove(typeof(TClass));
            }
        }

        /// <summary>
        /// Forgets one created instance; the registration stays, so the next request under its key
        /// creates a new one.
        /// </summary>
        public void Unregister<TClass>(TClass instance) where TClass : class
        {
            lock (_syncLock)
            {
                Dictionary<string, object> instances;
                if (!_instancesRegistry.TryGetValue(typeof(TClass), out instances))
                    return;
                // The matching keys are copied with ToList first, because removing entries while
                // enumerating the dictionary would throw; matching is by reference, and every key
                // holding that object is removed.
                foreach (string key in instances.Where(pair => ReferenceEquals(pair.Value, instance)).Select(pair => pair.Key).ToList())
                    instances.Remove(key);
            }
        }

        /// <summary>
        /// Forgets the instance created under key; the registration stays.
        /// </summary>
        public void Unregister<TClass>(string key) where TClass : class
        {
            lock (_syncLock)
            {
                Dictionary<string, object> instances;
                if (_instancesRegistry.TryGetValue(typeof(TClass), out instances))
                    instances.Remove(string.IsNullOrEmpty(key) ? _defaultKey : key);
            }
        }

        /// <summary>
        /// Never creates anything; it returns a copy of the instances already made, or an empty
        /// list.
        /// </summary>
        public IEnumerable<TService> GetAllCreatedInstances<TService>()
        {
            lock (_syncLock)
            {
                Dictionary<string, object> instances;
                if (!_instancesRegistry.TryGetValue(typeof(TService), out instances))
                    return new List<TService>();
                return instances.Values.Cast<TService>().ToList();
            }
        }

        public object GetService(Type serviceType)
        {
            return DoGetService(serviceType, null);
        }

        public object GetInstance(Type serviceType)
        {
            return DoGetService(serviceType, null);
        }

        public object GetInstance(Type serviceType, string key)
        {
            return DoGetService(serviceType, key);
        }

        public TService GetInstance<TService>()
        {
            return (TService)DoGetService(typeof(TService), null);
        }

        public TService GetInstance<TService>(string key)
        {
            return (TService)DoGetService(typeof(TService), key);
        }

        public IEnumerable<object> GetAllInstances(Type serviceType)
        {
            lock (_syncLock)
            {
                // A registered type that was never requested gets its unnamed instance first, so
                // the result holds at least one element.
                if (_interfaceToClassMap.ContainsKey(serviceType))
                    DoGetService(serviceType, null);
                Dictionary<string, object> instances;
                if (!_instancesRegistry.TryGetValue(serviceType, out instances))
                    return new List<object>();
                return instances.Values.ToList();
            }
        }

        public IEnumerable<TService> GetAllInstances<TService>()
        {
            // The cast is applied lazily to the copied list.
            return GetAllInstances(typeof(TService)).Cast<TService>();
        }

        private object DoGetService(Type serviceType, string key)
        {
            lock (_syncLock)
            {
                if (string.IsNullOrEmpty(key))
                    key = _defaultKey;

                Dictionary<string, object> instances;
                object instance;
                // A cache hit returns the very same object, so each key gives one instance for the
                // container's life.
                if (_instancesRegistry.TryGetValue(serviceType, out instances) && instances.TryGetValue(key, out instance))
                    return instance;

                Type classType;
                // Neither cached nor registered: activation fails instead of returning null.
                if (!_interfaceToClassMap.TryGetValue(serviceType, out classType))
                    throw new ActivationException("Type not found in cache: " + serviceType.FullName);

                // Creation runs inside the lock; MakeInstance calls back into DoGetService for
                // parameters, which re-enters the same lock on this thread because Monitor locks
                // are reentrant.
                instance = MakeInstance(classType);
                if (!_instancesRegistry.TryGetValue(serviceType, out instances))
                {
                    instances = new Dictionary<string, object>();
                    _instancesRegistry.Add(serviceType, instances);
                }
                // Stored under the requested type, not the class: after Register<IFoo, Foo>, a
                // request for IFoo is cached, but a request for Foo throws unless Foo was
                // registered too.
                instances[key] = instance;
                return instance;
            }
        }

        private object MakeInstance(Type classType)
        {
            // Only public instance constructors count.
            ConstructorInfo[] constructors = classType.GetConstructors(BindingFlags.Public | BindingFlags.Instance);
            // A single public constructor is used even without the attribute; with none, or
            // several and none marked, FirstOrDefault gives null.
            ConstructorInfo constructor = constructors.Length == 1
                ? constructors[0]
                : constructors.FirstOrDefault(c => c.GetCustomAttributes(typeof(PreferredConstructorAttribute), false).Length > 0);
            if (constructor == null)
                throw new ActivationException("Cannot create " + classType.FullName + ": no single public constructor and none marked PreferredConstructor.");

            // Each parameter is resolved as the unnamed instance of its type, so it must be
            // registered and is the object other consumers share.
            object[] parameters = constructor.GetParameters().Select(p => DoGetService(p.ParameterType, null)).ToArray();
            return constructor.Invoke(parameters);
        }
    }
}
