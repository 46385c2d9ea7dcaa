/*
 * Disposable service provider exposing a settable ServiceContainer of services.
 */
using System;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components {
    public interface ICvServiceProvider : IDisposable, IServiceProvider {
        ServiceContainer Services { get; set; }
    }
}
