/*
 * Multi-value converter that hands the bound values on as one object array, a shallow copy made by
 * Array.Clone. The result has the object[] shape that a RelayCommand<object[]> parameter, such as
 * VersionInfoCommand's, takes.
 */
using System;
using System.Globalization;
using HexagonUpdater.Models;
using Cannoli.v5_0.Interfaces.Commands;
using Cannoli.v5_0.Commands;
using System.Windows.Data;

namespace AppPackageControl
{
    public class ProductPackageComboConverter : IMultiValueConverter
    {
        public System.Object Convert(object[] values,
                                     System.Type      targetType,
                                     object           parameter,
                                     CultureInfo      culture)
        {
            return values.Clone();
        }

        public System.Object[] ConvertBack(System.Object   value,
                                           System.Type[]   targetTypes,
                                           object          parameter,
                                           CultureInfo     culture)
        {
            // Conversion is one-way only; any binding that tries to write back gets
            // NotSupportedException.
            throw new System.NotSupportedException();
        }

    }
}
