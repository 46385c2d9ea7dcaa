using System;
using System.Collections.Generic;
using System.Net.Cache;
using System.Security.Cryptography.X509Certificates;
using System.Web.Services;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Components.Diagnostics;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host.Models.HttpWebRequests;
using ElvaRia.Library.Components.LibraryServer;
using ElvaRia.Library.Components.LibraryServer.Interfaces;
using ElvaRia.Library.Components.LibraryServer.The.Controller;
using ElvaRia.Library.Components.LibraryServer.The.Element;
using ElvaRia.Library.Components.LibraryServer.The.Enumerations;
using ElvaRia.Library.Components.LibraryServer.The.Managers;
using ElvaRia.Library.Components.Logging;
using ElvaRia.Library.Components.Logging.The.Contexts;
using ElvaRia.Library.Components.Logging.The.Formats;
using ElvaRia.Library.Components.Logging.The.Loggers.Dispatchers;
using ElvaRia.Library.Components.Web;
using ElvaRia.Library.Components.Web.Exceptions;
using ElvaRia.Library.Components.Web.Results;
using ElvaRia.Library.Components.Web.Results.Builders;
using ElvaRia.Library.Components.Web.ServiceClients;
using ElvaRia.Library.Components.Web.Tokens;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// A handler is chosen by CanHandle before Handle is called with the same state.
    /// </summary>
    public interface IRequestSocketHandler
    {
        Boolean CanHandle(RequestSocketState state);
        void Handle(RequestSocketState state);
    }

    internal interface IOnlineLinkManager 
    {
        /// <summary>
        /// Keyed by tracking code; SetLink stores the link under that code.
        /// </summary>
        OnlineLink GetLink(String trackingCode);
        void SetLink(String trackingCode, OnlineLink link);
    }

    /// <summary>
    /// A queue of numbers to work on plus an "enumerate all" token that a consumer takes with
    /// PopEnumerateAllToken.
    /// </summary>
    internal interface IEnumerationManager 
    {
        Int32 NumberCount { get; }
        void Add(Int32 number);
        void AddAsync(Int32 number);
        void AddRange(IEnumerable<Int32> numbers);
        void AddRangeAsync(IEnumerable<Int32> numbers);
        /// <summary>
        /// Removes and returns up to count numbers.
        /// </summary>
        List<Int32> Pop(Int32 count);
        void AddEnumerateAllToken();
        /// <summary>
        /// True when a pending token was taken.
        /// </summary>
        Boolean PopEnumerateAllToken();
    }
}
