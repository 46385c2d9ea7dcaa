/*
 * Base controller contract: a replaceable DataModel, an event raised when it changes, and a data
 * source provider to load from.
 */
using System;
using ElvaRia.PlayerComponent.Model;
namespace ElvaRia.PlayerComponent {
    public interface IDataController {
        event EventHandler DataModelChanged;
        DataModel DataModel { get; set; }
        void LoadDataProvider(IDataSourceProvider dataProvider);
    }
}
