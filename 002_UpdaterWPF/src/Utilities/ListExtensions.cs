using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using NLog;
using Updater.WPF.Views.KeysView.Models;
using HexagonUpdater.Models;
using Newtonsoft.Json;

namespace Updater.WPF.Utilities
{
    public static class ListExtensions
    {
        public static void RemoveCompleted( this List<Task> i_List )
        {
            foreach ( Task t in i_List.Where( i_X => i_X.IsCompleted ).ToList() )
            {
                i_List.Remove( t );
            }
        }

        public static ObservableCollection<T> ToObservableCollection<T>( this IList<T> i_List )
        {
            var observableCollection = new ObservableCollection<T>();

            foreach ( T i in i_List )
            {
                observableCollection.Add( i );
            }

            return observableCollection;
        }

        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Y-combinator function
        /// </summary>
        private static Func<TA, TR> Y<TA, TR>( Func<Func<TA, TR>, Func<TA, TR>> i_F )
        {
            var f = new Recursive<TA, TR>( i_R =>
         {
             return new Func<TA, TR>( i_A =>
            {
                return i_F( i_R( i_R ) )( i_A );
            } );
         } );

            return f( f );
        }

        /// <summary>
        /// Recursive KeyChild node traversal method
        /// </summary>
        /// <param name="i_Source">Source IEnumerable obj</param>
        /// <param name="i_Predicate">Boolean predicate to execute for each node</param>
        public static IEnumerable<KeyChild> TraverseKeyChildren( this IEnumerable<KeyChild> i_Source,
                                                                 Func<KeyChild, bool> i_Predicate )
        {
            return Y<IEnumerable<KeyChild>, IEnumerable<KeyChild>>( i_F =>
              {
                  return i_Items =>

                  {
                      List<KeyChild> l = new List<KeyChild>( i_Items.Where( i_Predicate ) );
                      l.AddRange( i_Items.SelectMany( i_I => i_F( i_I.KeyChildrenNodes ) ) );

                      return l;
                  };
              } )( i_Source );
        }

        /// <summary>
        /// Extension method for observable collections to check if an item already exists in the list. If it has changed
        /// then update the UI etc.
        /// </summary>
        /// <typeparam name="T">The Type</typeparam>
        /// <param name="i_List">The list</param>
        /// <param name="i_Item">The new item</param>
        /// <param name="i_FilterCondition">Condition which must be satisfied before checking if an item has been updated</param>
        /// <param name="i_Predicate">Func to determine the linq comparison</param>
        public static void AddOrUpdate<T>( this ObservableCollection<T> i_List, T i_Item,
                                           Func<T, bool> i_FilterCondition, Func<T, bool> i_Predicate )
            where T : ProductRemote
        {
            T existingProduct = i_List.FirstOrDefault( i_Predicate );

            if ( existingProduct == null )
            {
                // Item does not exist so just add it to the list. 
                i_List.Add( i_Item );
            }
            else
            {
                // Check if the filter has been met or passed
                if ( !i_FilterCondition( existingProduct ) )
                {
                    return;
                }

                string jsonExisting = JsonConvert.SerializeObject( existingProduct );
                string jsonNew = JsonConvert.SerializeObject( i_Item );

                // Replace
                if ( !jsonExisting.Equals( jsonNew ) )
                {
                    int index = i_List.IndexOf( existingProduct );
                    i_List[index] = i_Item;

                    Logger.Debug( "Updated (" + existingProduct.Name + ") due to change from server" );
                }
            }
        }

        private delegate Func<TA, TR> Recursive<TA, TR>( Recursive<TA, TR> i_R );
    }
}
