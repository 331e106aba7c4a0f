/*
 * Base for the entity types, giving each one a Guid Id.
 */
using System;

namespace BTSTypes
{
  public abstract class BtsEntity
  {
    public Guid Id { get; set; }
  }
}
