using System;
using System.Collections.Generic;
using System.Linq;
using HexagonUpdater.Models.Interfaces;
using LiteDB;

namespace HexagonUpdater.DAL.LightDb
{
    /// <summary>
    /// Reads a catalog file with LiteDB; each type T is the collection of T's name. The file is
    /// open only while one read runs, so a newer catalog can replace it.
    /// </summary>
    public class LiteDbDataAccessLayer : IUpdaterDatabase
    {
        /// <summary>
        /// The catalog's mapping: System.Version is stored as its text.
        /// </summary>
        public static BsonMapper Mapper { get; } = CreateMapper();

        public string Filename { get; set; }

        public IEnumerable<T> ReadAll<T>()
        {
            using (var db = new LiteDatabase(new ConnectionString { Filename = Filename, ReadOnly = true }, Mapper))
            {
                return db.GetCollection<T>().FindAll().ToList();
            }
        }

        private static BsonMapper CreateMapper()
        {
            var mapper = new BsonMapper();
            mapper.RegisterType(i_Version => i_Version.ToString(), i_Value => Version.Parse(i_Value.AsString));

            return mapper;
        }
    }
}
