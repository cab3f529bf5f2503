using System;
using Microsoft.Practices.Unity;

namespace Cannoli.v5_0
{
    /// <summary>
    /// Process-wide service locator. The application publishes its Unity container once at start
    /// (IoC.Current = new IoC(container)); views and services then resolve through Current.Container.
    /// </summary>
    public class IoC
    {
        public static IoC Current { get; set; }

        public IoC(IUnityContainer i_Container)
        {
            Container = new IoCContainer(i_Container);
        }

        public IoCContainer Container { get; }
    }

    /// <summary>
    /// Resolves instances from the wrapped Unity container, so lifetimes registered there
    /// (singletons included) are the ones callers get.
    /// </summary>
    public class IoCContainer
    {
        private readonly IUnityContainer _container;

        public IoCContainer(IUnityContainer i_Container)
        {
            _container = i_Container ?? throw new ArgumentNullException(nameof(i_Container));
        }

        public T GetInstance<T>() => _container.Resolve<T>();

        public object GetInstance(Type i_Type) => _container.Resolve(i_Type);
    }
}
