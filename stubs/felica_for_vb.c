/* Stand-in for felica_for_vb.dll, the Windows library of a FeliCa reader/writer, with the card
 * or phone held over the reader. It is set by environment variables:
 *   FELICA_IDM       the IDm of the card on the reader, 16 hex digits; unset or empty: no card
 *   FELICA_FAIL      init, open, push or activate: that call answers NG
 *   FELICA_PUSH_LOG  a file to which each rw_push appends the packet it received, as hex
 * Addresses in the structures are 32-bit, as in the 32-bit process the code was built for. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define OK 1
#define NG 0

struct polling {
    int32_t system_code;
    uint8_t time_slot;
};

struct card_information {
    int32_t idm;
    int32_t pmm;
};

/* The card's manufacture parameter: no setting names one, so every card has this. */
static const uint8_t card_pmm[8] = {0x01, 0x20, 0x22, 0x04, 0x27, 0x67, 0x77, 0xFF};
static int last_failed;

/* OK unless FELICA_FAIL names the call; get_last_error_types reports the outcome. */
static uint8_t answer(const char *call, int ok)
{
    const char *fail = getenv("FELICA_FAIL");
    last_failed = !ok || (fail && strcmp(fail, call) == 0);
    return last_failed ? NG : OK;
}

/* The IDm of the card on the reader, or 0 where there is none. */
static int card_idm(uint8_t idm[8])
{
    const char *hex = getenv("FELICA_IDM");
    int i;
    unsigned int byte;
    if (!hex || strlen(hex) != 16)
        return 0;
    for (i = 0; i < 8; i++) {
        if (sscanf(hex + 2 * i, "%2x", &byte) != 1)
            return 0;
        idm[i] = (uint8_t)byte;
    }
    return 1;
}

static uint8_t *address(int32_t value)
{
    return (uint8_t *)(uintptr_t)(uint32_t)value;
}

uint8_t initialize_library(void) { return answer("init", 1); }
uint8_t dispose_library(void) { return answer("dispose", 1); }
uint8_t open_reader_writer_auto(void) { return answer("open", 1); }
uint8_t close_reader_writer(void) { return answer("close", 1); }

uint8_t polling_and_get_card_information(struct polling *polling, uint8_t *number_of_cards,
                                         struct card_information *card)
{
    uint8_t idm[8];
    if (!card_idm(idm))
        return answer("polling", 0);
    memcpy(address(card->idm), idm, 8);
    memcpy(address(card->pmm), card_pmm, 8);
    *number_of_cards = 1;
    return answer("polling", 1);
}

/* Takes a packet whose last two bytes, high first, bring the sum of the bytes before them to 0
 * modulo 65536, sent to the IDm of the card on the reader. */
uint8_t rw_push(const uint8_t *idm, uint8_t length, const uint8_t *data)
{
    const char *log = getenv("FELICA_PUSH_LOG");
    uint8_t card[8];
    unsigned int sum = 0;
    int i;
    if (log && *log) {
        FILE *f = fopen(log, "a");
        if (f) {
            for (i = 0; i < length; i++)
                fprintf(f, "%02X", data[i]);
            fputc('\n', f);
            fclose(f);
        }
    }
    for (i = 0; i + 2 < length; i++)
        sum += data[i];
    return answer("push", length >= 2 && card_idm(card) && memcmp(idm, card, 8) == 0 &&
                              ((sum + (data[length - 2] << 8 | data[length - 1])) & 0xFFFF) == 0);
}

uint8_t rw_activate_2(const uint8_t *idm, uint8_t *action_flag, uint8_t *status)
{
    return answer("activate", 1);
}

uint8_t get_last_error_types(int32_t *felica_error_type, int32_t *rw_error_type)
{
    *felica_error_type = last_failed;
    *rw_error_type = last_failed;
    return OK;
}
