/*
 * Disposable source of DataEntry records, carrying a free-form Tag object alongside the list.
 */
using System;
using System.Collections.Generic;
using ElvaRia.PlayerComponent.Model;
namespace ElvaRia.PlayerComponent {
    public interface IDataSourceProvider:IDisposable {
        object Tag { get; set; }
        List<DataEntry> DataList { get; set; }
    }
}
