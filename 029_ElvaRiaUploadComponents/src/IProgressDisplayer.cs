/*
 * Displayer that adds a settable numeric progress value.
 */
using System;

namespace ElvaRia.Upload.Components {

    public interface IProgressDisplayer : IDisplayer {

        double Progress { get; set; }
    } 
}
