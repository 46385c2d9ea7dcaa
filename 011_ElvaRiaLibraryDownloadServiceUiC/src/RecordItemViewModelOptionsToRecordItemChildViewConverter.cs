/*
 * A one-way binding converter that turns a record item option into a newly created child view, so
 * a row can switch between its info layout and its progress layout.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    [ValueConversion(typeof(RecordItemViewModelOptions), typeof(Control))]
    internal class RecordItemViewModelOptionsToRecordItemChildViewConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // This is an unboxing cast: a null value or one that is not this option type throws
            // instead of falling back to a default.
            var option = (RecordItemViewModelOptions)value;
            return this.CreateComponent(option);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// A new control is built on every conversion. ShowInfo gives the info view, ShowProgress
        /// gives the progress view, and any other option returns null.
        /// </summary>
        private Control CreateComponent(RecordItemViewModelOptions option)
        {
            Control view = null;
            switch (option)
            {
                case RecordItemViewModelOptions.ShowInfo:
                    view = new RecordItemInfoView();
                    break;
                case RecordItemViewModelOptions.ShowProgress:
                    view = new RecordItemProgressView();
                    break;
            }

            return view;
        }
    }
}
