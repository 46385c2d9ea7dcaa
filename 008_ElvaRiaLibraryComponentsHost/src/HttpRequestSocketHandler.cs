/*
 * Declares three contracts. A request-socket handler says whether it can take a RequestSocketState
 * and handles it. A store gets and sets online links keyed by tracking code. A manager of integers
 * adds them singly or in ranges, either directly or asynchronously. It exposes their count, pops a
 * requested number of them as a List, and adds and pops an enumerate-all token.
 */
using System;
using System.Collections.Generic;
using System.Net.Cache;
using System.Security.Cryptography.X509Certificates;
using System.Web.Services;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host.Models.HttpWebRequests;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    public interface IRequestSocketHandler
    {
        Boolean CanHandle(RequestSocketState state);
        void Handle(RequestSocketState state);
    }

    internal interface IOnlineLinkManager 
    {
        OnlineLink GetLink(String trackingCode);
        void SetLink(String trackingCode, OnlineLink link);
    }

    internal interface IEnumerationManager 
    {
        Int32 NumberCount { get; }
        void Add(Int32 number);
        void AddAsync(Int32 number);
        void AddRange(IEnumerable<Int32> numbers);
        void AddRangeAsync(IEnumerable<Int32> numbers);
        List<Int32> Pop(Int32 count);
        void AddEnumerateAllToken();
        Boolean PopEnumerateAllToken();
    }
}
