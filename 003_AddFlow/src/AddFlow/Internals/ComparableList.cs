/*
 * Holds a list of objects together with an item comparer, which defaults to
 * Comparer<object>.Default when none is given.
 */
using System.Collections.Generic;

namespace AddFlow.Internals {
  class ComparableList : List<object> {
    protected Comparer<object> ItemComparer;

    internal ComparableList ()
      : this (Comparer<object>.Default)
    {
    }

    internal ComparableList (Comparer<object> comparer)
    {
      ItemComparer = comparer;
    }
  }
}
