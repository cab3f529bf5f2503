using Cannoli.v5_0.Interfaces;
using Cannoli.v5_0.Logging;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.Models.Interfaces;
using Microsoft.Practices.Unity;

namespace Updater.WPF.Utilities
{
    /// <summary>
    /// Initializes and registers dependency injection for the application using Unity Container
    /// </summary>
    public static class Bootstrap
    {
        /// <summary>
        /// Method to register IoC services using unity
        /// </summary>
        /// <param name="i_Container">IoC container object</param>
        public static void InitializeUnity( IUnityContainer i_Container )
        {
            i_Container
                .RegisterType<IUpdaterDatabase, LiteDbDataAccessLayer>(new ContainerControlledLifetimeManager())
                .RegisterType<ILogger, DummyLogger>( new ContainerControlledLifetimeManager() );
        }
    }
}
