/*
 * Declares twenty-one named slots, Slot0 through Slot20, whose underlying integers default to 0
 * through 20.
 */
namespace DataConversion
{
    internal enum Slot
    {
        Slot0,
        Slot1,
        Slot2,
        Slot3,
        Slot4,
        Slot5,
        Slot6,
        Slot7,
        Slot8,
        Slot9,
        Slot10,
        Slot11,
        Slot12,
        Slot13,
        Slot14,
        Slot15,
        Slot16,
        Slot17,
        Slot18,
        Slot19,
        Slot20
    }
}
